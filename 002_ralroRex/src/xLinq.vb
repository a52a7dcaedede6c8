' Aggregates and joins ADO.NET DataTables with LINQ to DataSet, returning new tables or row arrays
' and leaving the inputs unchanged. Each group-by function builds an empty result table whose
' columns take the caller's argument names. It then runs a deferred Group By query over the source
' rows and copies each group's keys and sum into the result by position; most versions then
' re-sort through a DataView. The join functions clone the left schema and append the right
' table's columns whose names are new. They fill rows by concatenating value arrays in that same
' column order, so the schema step and the value step must stay in step. The join functions wrap
' their work in Enter/Exit logging through modLogger.Logger; the group-by functions do no logging
' or argument checks.
Option Compare Text

#Region "Imports"
Imports System.Data.DataTableExtensions
Imports System.Data.SqlClient
#End Region

''' <summary>
''' Option Compare Text makes every string = and &lt;&gt; in this module compare without regard to
''' case, which matters in the joins' column-name matching. LINQ join keys and single-column group
''' keys use the key type's default equality instead, so "abc" and "ABC" form separate groups and do
''' not match each other.
''' </summary>
Public Module xLinq

#Region "Datatable GroupBy Sum"

    ''' <summary>
    ''' Groups by one column read as String and totals one column read as Nullable(Of Decimal), so
    ''' DBNull amounts add nothing and a group whose amounts are all DBNull totals 0. The amount
    ''' column must hold Decimal values and the group column String values, otherwise Field throws
    ''' InvalidCastException. Example: rows (A, 2.5), (B, DBNull), (A, 4) give A = 6.5 and B = 0.
    ''' Three strings after the table select this overload.
    ''' </summary>
    Public Function DatatableGroupBy_Sum(dt As DataTable, groupByColumn As String, sumColumnDecimal As String) As DataTable


        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_Sum(dt, "ProductID", "OrderTotalDecimal")
        ' dt = DatatableGroupBy_Sum(dt, "ProductID", "Qty")


        '"declare variables"
        Dim dt_group As New DataTable
        ' Result columns take the caller's names, so passing the same name for both arguments
        ' makes the second Add throw DuplicateNameException.
        dt_group.Columns.Add(groupByColumn, GetType(String))
        ' The later sort works on this String key column, so numeric-looking keys order as text:
        ' "10" sorts before "9".
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = MyRow.Field(Of String)(groupByColumn) Into GroupByColumn_Group = Group _
            Select GroupedRow, SumColumn = GroupByColumn_Group.Sum(Function(row) row.Field(Of Nullable(Of Decimal))(sumColumnDecimal))

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            ' The query is deferred and first runs when this loop enumerates it. Groups arrive in
            ' order of each key's first appearance in the source, and values are placed by
            ' position, so the argument order must match the column order added above.
            dt_group.Rows.Add(MyData.GroupedRow, MyData.SumColumn)
        Next

        'sort when done
        Dim dt_view As DataView = New DataView(dt_group, "", groupByColumn, DataViewRowState.CurrentRows)
        ' ToTable copies the view's rows in sort order into a new table, so the caller gets a
        ' fresh sorted table; an empty source yields an empty table that still has both columns.
        Return (dt_view.ToTable)

    End Function

    ''' <summary>
    ''' Groups on a String column plus an Int32 column and totals an Int32 column; four strings
    ''' after the table select this overload. Field(Of Integer) throws on DBNull and on any other
    ''' stored type such as Int64 or Decimal, and the integer Sum throws OverflowException once a
    ''' group's total passes Integer.MaxValue. Example: (Pen, 7, 2), (Pen, 7, 3), (Pen, 8, 1) give
    ''' (Pen, 7, 5) and (Pen, 8, 1).
    ''' </summary>
    Public Function DatatableGroupBy_Sum(dt As DataTable, groupByColumn As String, groupByColumn2_Integer As String, sumColumnInteger As String) As DataTable


        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_Sum(dt, "ProductName", "ProductID", "Qty")


        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2_Integer, GetType(Integer))
        ' Column order here fixes the positional order used by Rows.Add below: string key, integer
        ' key, total.
        dt_group.Columns.Add(sumColumnInteger, GetType(Integer))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of Integer)(groupByColumn2_Integer)}.GroupByCol_2 _
            Into ProductGroups = Group _
            Select GroupedRow, SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Integer)(sumColumnInteger)), GroupByCol_2, ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            ' Rows with the same string but a different integer stay in separate groups, because
            ' both values make up the group key.
            dt_group.Rows.Add(MyData.GroupedRow, MyData.GroupByCol_2, MyData.SumColumn)
        Next

        'sort when done
        Dim dt_view As DataView = New DataView(dt_group, "", groupByColumn & "," & groupByColumn2_Integer, DataViewRowState.CurrentRows)
        ' The sort string lists both key columns separated by commas, so rows order by the string
        ' key first and, within it, by the integer key numerically.
        Return (dt_view.ToTable)

    End Function

    ''' <summary>
    ''' Groups on three String columns and totals one Decimal column; five strings after the table
    ''' select this overload. Amounts are read with Field(Of Decimal), which throws
    ''' InvalidCastException on DBNull, unlike the single-key overload that reads Nullable(Of
    ''' Decimal).
    ''' </summary>
    Public Function DatatableGroupBy_Sum(dt As DataTable, groupByColumn As String, groupByColumn2 As String, groupByColumn3 As String, sumColumnDecimal As String) As DataTable

        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_Sum(dt, "ProductID", "CountryName", "ShipZip", "OrderTotal")


        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2, GetType(String))
        dt_group.Columns.Add(groupByColumn3, GetType(String))
        ' Decimal sums keep exact decimal scale, so 0.1 + 0.2 totals exactly 0.3; a group total
        ' beyond Decimal's range throws OverflowException.
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of String)(groupByColumn2)}.GroupByCol_2, _
                GroupByCol_3 = New With {.GroupByCol_3 = MyRow.Field(Of String)(groupByColumn3)}.GroupByCol_3 _
            Into ProductGroups = Group _
            Select GroupedRow, SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(sumColumnDecimal)), GroupByCol_2, GroupByCol_3, ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            ' Keys are written in key order with the total last, matching the result table's
            ' column order rather than the Select's order, where the total comes second.
            dt_group.Rows.Add(MyData.GroupedRow, MyData.GroupByCol_2, MyData.GroupByCol_3, MyData.SumColumn)
        Next

        'sort when done
        Dim dt_view As DataView = New DataView(dt_group, "", groupByColumn & "," & groupByColumn2 & "," & groupByColumn3, DataViewRowState.CurrentRows)
        ' The sort string joins the three names with commas, so the result orders by the first
        ' key, then the second, then the third, each compared as text.
        Return (dt_view.ToTable)

    End Function

    ''' <summary>
    ''' Groups on one String column and totals three Decimal columns within each group. Any amount
    ''' column holding DBNull or a non-Decimal type makes Field(Of Decimal) throw. Example: rows
    ''' (P1, 10, 1, 2) and (P1, 5, 0.5, 0) give (P1, 15, 1.5, 2).
    ''' </summary>
    Public Function DatatableGroupBy_SumMultipleColumns(dt As DataTable, groupByColumn As String, SumColumn1_Decimal As String, SumColumn2_Decimal As String, SumColumn3_Decimal As String) As DataTable

        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_SumMultipleColumns(dt, "ProductID", "OrderTotal", "TaxTotal", "ShippingTotal")


        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(SumColumn1_Decimal, GetType(Decimal))
        dt_group.Columns.Add(SumColumn2_Decimal, GetType(Decimal))
        ' Passing the same column name for two sums makes a later Add throw
        ' DuplicateNameException, so the three amount columns must be distinct.
        dt_group.Columns.Add(SumColumn3_Decimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol _
            Into ProductGroups = Group _
            Select GroupedRow, SumColumn1 = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(SumColumn1_Decimal)), SumColumn2 = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(SumColumn2_Decimal)), SumColumn3 = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(SumColumn3_Decimal)), ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            dt_group.Rows.Add(MyData.GroupedRow, MyData.SumColumn1, MyData.SumColumn2, MyData.SumColumn3)
        Next

        ' Unlike the other DataTable overloads, this one returns dt_group without a DataView, so
        ' rows keep the order in which each key first appears in the source.
        Return (dt_group)

    End Function

    ''' <summary>
    ''' Four-key variant selected by six strings after the table: four String keys, then the column
    ''' to total as non-null Decimal. Example: (Ann, FR, Jan, Toys, 3) and (Ann, FR, Jan, Toys, 4)
    ''' give one row totalling 7, while a row differing only in month stays separate.
    ''' </summary>
    Public Function DatatableGroupBy_Sum(dt As DataTable, groupByColumn As String, groupByColumn2 As String, groupByColumn3 As String, groupByColumn4 As String, sumColumnDecimal As String) As DataTable

        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_Sum(dt, "Name", "CountryName", "Addmonth", "Category", "OrderTotal")


        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2, GetType(String))
        dt_group.Columns.Add(groupByColumn3, GetType(String))
        dt_group.Columns.Add(groupByColumn4, GetType(String))
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of String)(groupByColumn2)}.GroupByCol_2, _
                GroupByCol_3 = New With {.GroupByCol_3 = MyRow.Field(Of String)(groupByColumn3)}.GroupByCol_3, _
                GroupByCol_4 = New With {.GroupByCol_4 = MyRow.Field(Of String)(groupByColumn4)}.GroupByCol_4 _
            Into ProductGroups = Group _
            Select GroupedRow, SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(sumColumnDecimal)), GroupByCol_2, GroupByCol_3, GroupByCol_4, ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            ' Source rows whose key is DBNull read as Nothing and are grouped together under that
            ' Nothing key rather than being dropped.
            dt_group.Rows.Add(MyData.GroupedRow, MyData.GroupByCol_2, MyData.GroupByCol_3, MyData.GroupByCol_4, MyData.SumColumn)
        Next

        'sort when done
        Dim dt_view As DataView = New DataView(dt_group, "", groupByColumn & "," & groupByColumn2 & "," & groupByColumn3 & "," & groupByColumn4, DataViewRowState.CurrentRows)
        ' The sort uses all four keys in argument order.
        Return (dt_view.ToTable)

    End Function

    ''' <summary>
    ''' Nine-key variant selected by eleven strings after the table: nine String keys in order, then
    ''' the Decimal column to total. Every named column must exist in the source, or Field throws
    ''' ArgumentException when the query runs.
    ''' </summary>
    Public Function DatatableGroupBy_Sum(dt As DataTable, groupByColumn As String, groupByColumn2 As String, groupByColumn3 As String, groupByColumn4 As String, groupByColumn5 As String, groupByColumn6 As String, groupByColumn7 As String, groupByColumn8 As String, groupByColumn9 As String, sumColumnDecimal As String) As DataTable

        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_Sum(dt, "Name", "CountryName", "Addmonth", "Category", "OrderTotal")


        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2, GetType(String))
        dt_group.Columns.Add(groupByColumn3, GetType(String))
        dt_group.Columns.Add(groupByColumn4, GetType(String))
        dt_group.Columns.Add(groupByColumn5, GetType(String))
        dt_group.Columns.Add(groupByColumn6, GetType(String))
        dt_group.Columns.Add(groupByColumn7, GetType(String))
        dt_group.Columns.Add(groupByColumn8, GetType(String))
        dt_group.Columns.Add(groupByColumn9, GetType(String))
        ' The Decimal total is the tenth and last column, matching the last value passed to
        ' Rows.Add below.
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of String)(groupByColumn2)}.GroupByCol_2, _
                GroupByCol_3 = New With {.GroupByCol_3 = MyRow.Field(Of String)(groupByColumn3)}.GroupByCol_3, _
                GroupByCol_4 = New With {.GroupByCol_4 = MyRow.Field(Of String)(groupByColumn4)}.GroupByCol_4, _
                GroupByCol_5 = New With {.GroupByCol_5 = MyRow.Field(Of String)(groupByColumn5)}.GroupByCol_5, _
                GroupByCol_6 = New With {.GroupByCol_6 = MyRow.Field(Of String)(groupByColumn6)}.GroupByCol_6, _
                GroupByCol_7 = New With {.GroupByCol_7 = MyRow.Field(Of String)(groupByColumn7)}.GroupByCol_7, _
                GroupByCol_8 = New With {.GroupByCol_8 = MyRow.Field(Of String)(groupByColumn8)}.GroupByCol_8, _
                GroupByCol_9 = New With {.GroupByCol_9 = MyRow.Field(Of String)(groupByColumn9)}.GroupByCol_9 _
            Into ProductGroups = Group _
            Select GroupedRow, _
            SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(sumColumnDecimal)), _
            GroupByCol_2, _
            GroupByCol_3, _
            GroupByCol_4, _
            GroupByCol_5, _
            GroupByCol_6, _
            GroupByCol_7, _
            GroupByCol_8, _
            GroupByCol_9, _
            ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            ' Values go in column order, nine keys and then the total. Reordering only the
            ' Columns.Add calls or only these arguments would put values under the wrong headings
            ' or fail the conversion into the Decimal column.
            dt_group.Rows.Add(MyData.GroupedRow, _
                              MyData.GroupByCol_2, _
                              MyData.GroupByCol_3, _
                              MyData.GroupByCol_4, _
                              MyData.GroupByCol_5, _
                              MyData.GroupByCol_6, _
                              MyData.GroupByCol_7, _
                              MyData.GroupByCol_8, _
                              MyData.GroupByCol_9, _
                              MyData.SumColumn)
        Next

        'sort when done
        Dim dt_view As DataView = New DataView(dt_group, "", groupByColumn & "," & _
                                               groupByColumn2 & "," & _
                                               groupByColumn3 & "," & _
                                               groupByColumn4 & "," & _
                                               groupByColumn5 & "," & _
                                               groupByColumn6 & "," & _
                                               groupByColumn7 & "," & _
                                               groupByColumn8 & "," & _
                                               groupByColumn9, DataViewRowState.CurrentRows)
        ' The sort string lists the nine keys comma-separated, so earlier keys take precedence
        ' when ordering.
        Return (dt_view.ToTable)

    End Function

    ''' <summary>
    ''' Ten-key variant selected by twelve strings after the table; it follows the nine-key overload
    ''' step for step, with the total as the eleventh column.
    ''' </summary>
    Public Function DatatableGroupBy_Sum(dt As DataTable, groupByColumn As String, groupByColumn2 As String, groupByColumn3 As String, groupByColumn4 As String, groupByColumn5 As String, groupByColumn6 As String, groupByColumn7 As String, groupByColumn8 As String, groupByColumn9 As String, groupByColumn10 As String, sumColumnDecimal As String) As DataTable

        'EXAMPLES:
        '---------
        ' dt = DatatableGroupBy_Sum(dt, "Name", "CountryName", "Addmonth", "Category", "OrderTotal")


        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2, GetType(String))
        dt_group.Columns.Add(groupByColumn3, GetType(String))
        dt_group.Columns.Add(groupByColumn4, GetType(String))
        dt_group.Columns.Add(groupByColumn5, GetType(String))
        dt_group.Columns.Add(groupByColumn6, GetType(String))
        dt_group.Columns.Add(groupByColumn7, GetType(String))
        dt_group.Columns.Add(groupByColumn8, GetType(String))
        dt_group.Columns.Add(groupByColumn9, GetType(String))
        dt_group.Columns.Add(groupByColumn10, GetType(String))
        ' The total must come after all ten keys because Rows.Add below writes values by position.
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = DataTableExtensions.AsEnumerable(dt)

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of String)(groupByColumn2)}.GroupByCol_2, _
                GroupByCol_3 = New With {.GroupByCol_3 = MyRow.Field(Of String)(groupByColumn3)}.GroupByCol_3, _
                GroupByCol_4 = New With {.GroupByCol_4 = MyRow.Field(Of String)(groupByColumn4)}.GroupByCol_4, _
                GroupByCol_5 = New With {.GroupByCol_5 = MyRow.Field(Of String)(groupByColumn5)}.GroupByCol_5, _
                GroupByCol_6 = New With {.GroupByCol_6 = MyRow.Field(Of String)(groupByColumn6)}.GroupByCol_6, _
                GroupByCol_7 = New With {.GroupByCol_7 = MyRow.Field(Of String)(groupByColumn7)}.GroupByCol_7, _
                GroupByCol_8 = New With {.GroupByCol_8 = MyRow.Field(Of String)(groupByColumn8)}.GroupByCol_8, _
                GroupByCol_9 = New With {.GroupByCol_9 = MyRow.Field(Of String)(groupByColumn9)}.GroupByCol_9, _
                GroupByCol_10 = New With {.GroupByCol_10 = MyRow.Field(Of String)(groupByColumn10)}.GroupByCol_10 _
            Into ProductGroups = Group _
            Select GroupedRow, _
            SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(sumColumnDecimal)), _
            GroupByCol_2, _
            GroupByCol_3, _
            GroupByCol_4, _
            GroupByCol_5, _
            GroupByCol_6, _
            GroupByCol_7, _
            GroupByCol_8, _
            GroupByCol_9, _
            GroupByCol_10, _
            ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            dt_group.Rows.Add(MyData.GroupedRow, _
                              MyData.GroupByCol_2, _
                              MyData.GroupByCol_3, _
                              MyData.GroupByCol_4, _
                              MyData.GroupByCol_5, _
                              MyData.GroupByCol_6, _
                              MyData.GroupByCol_7, _
                              MyData.GroupByCol_8, _
                              MyData.GroupByCol_9, _
                              MyData.GroupByCol_10, _
                              MyData.SumColumn)
        Next

        'sort when done
        Dim dt_view As DataView = New DataView(dt_group, "", groupByColumn & "," & _
                                               groupByColumn2 & "," & _
                                               groupByColumn3 & "," & _
                                               groupByColumn4 & "," & _
                                               groupByColumn5 & "," & _
                                               groupByColumn6 & "," & _
                                               groupByColumn7 & "," & _
                                               groupByColumn8 & "," & _
                                               groupByColumn9 & "," & _
                                               groupByColumn10, DataViewRowState.CurrentRows)
        ' As in the other sorted overloads, ToTable gives a new table in the order of the ten-key
        ' sort.
        Return (dt_view.ToTable)

    End Function

#End Region

#Region "Datatable Joins"

    ''' <summary>
    ''' Left outer join on Int32 keys. Every left row appears once per matching right row, or once
    ''' with empty right columns when nothing matches. Keys are read with Field(Of Integer), so a
    ''' DBNull key or one stored as another type throws InvalidCastException. Example: left Ids 1
    ''' and 2 with right Ids 1 and 1 give two rows for Id 1 and one row for Id 2.
    ''' </summary>
    Public Function LeftJoin(leftDt As DataTable, rightDt As DataTable, leftColumn As String, rightColumn As String) As DataTable

        ' Any failure, including the missing-column checks below, lands in the Catch, which throws
        ' the exception object returned by modLogger.Logger.LogException.
        Try
            modLogger.Logger.Log("Enter")

            'check join columns
            If Not leftDt.Columns.Contains(leftColumn) Then Throw New Exception("Missing Column: " & leftColumn)
            ' Both key columns are checked before any schema work, so a bad name fails early with
            ' a message naming the column instead of surfacing later from Field.
            If Not rightDt.Columns.Contains(rightColumn) Then Throw New Exception("Missing Column: " & rightColumn)

            'left columns plus the right columns not already there
            Dim dt_result As DataTable = leftDt.Clone
            ' These are fresh DataColumn objects carrying name, type, expression and mapping,
            ' because a column already owned by rightDt cannot be added to another table.
            Dim RightColumns = rightDt.Columns.OfType(Of DataColumn).Select(Function(dc) New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList
            ' The left copies serve only as a name list for the column filter and the query's
            ' value filter.
            Dim LeftColumns = leftDt.Columns.OfType(Of DataColumn).Select(Function(dc) New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList
            ' Rows below are filled by position: all left values, then the right values in
            ' right-table order, skipping each right column whose name already exists in the
            ' left table, including the join key itself. Name
            ' matching here follows Option Compare Text, so "Id" and "ID" count as the same name.
            dt_result.Columns.AddRange(RightColumns.Where(Function(x) Not LeftColumns.Any(Function(y) x.ColumnName = y.ColumnName)).ToArray)

            'create LINQ query
            Dim JoinQuery = _
                From a In leftDt.AsEnumerable _
                Group Join tempb In rightDt.AsEnumerable _
                    On a.Field(Of Integer)(leftColumn) Equals tempb.Field(Of Integer)(rightColumn) _
                Into Group _
                From b In Group.DefaultIfEmpty _
                Select If(b Is Nothing, a.ItemArray, a.ItemArray.Concat(b.ItemArray.Where(Function(v, i) Not LeftColumns.Any(Function(y) RightColumns(i).ColumnName = y.ColumnName))).ToArray)

            'project into the final DataTable
            For Each RowValues As Object() In JoinQuery
                ' The query runs here. An unmatched left row supplies only the left values, so the
                ' trailing right columns take their default, DBNull. dt_result is a Clone of
                ' leftDt and keeps its constraints, so a left row matched by two right rows is
                ' added twice and fails any primary key or unique constraint copied from the left
                ' table.
                dt_result.Rows.Add(RowValues)
            Next

            ' The result is a new table; leftDt and rightDt are only read.
            Return dt_result

        Catch ex As Exception
            Throw modLogger.Logger.LogException(ex, "")
        Finally
            ' Exit is logged whether the method returns or throws.
            modLogger.Logger.Log("Exit")
        End Try

    End Function

    ''' <summary>
    ''' The same left outer join as LeftJoin, but keys are read with Field(Of String), so both key
    ''' columns must hold strings. Key matching uses ordinal String equality, so "ab" does not match
    ''' "AB". A left row whose key is DBNull finds no match and is kept with empty right columns.
    ''' </summary>
    Public Function LeftJoin_StringField(leftDt As DataTable, rightDt As DataTable, leftColumn As String, rightColumn As String) As DataTable

        Try
            modLogger.Logger.Log("Enter")

            'check join columns
            If Not leftDt.Columns.Contains(leftColumn) Then Throw New Exception("Missing Column: " & leftColumn)
            If Not rightDt.Columns.Contains(rightColumn) Then Throw New Exception("Missing Column: " & rightColumn)

            'left columns plus the right columns not already there
            Dim dt_result As DataTable = leftDt.Clone
            Dim RightColumns = rightDt.Columns.OfType(Of DataColumn).Select(Function(dc) New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList
            Dim LeftColumns = leftDt.Columns.OfType(Of DataColumn).Select(Function(dc) New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList
            ' A right column whose name differs from a left one only by case is dropped here, and
            ' its value is skipped by the matching filter in the query.
            dt_result.Columns.AddRange(RightColumns.Where(Function(x) Not LeftColumns.Any(Function(y) x.ColumnName = y.ColumnName)).ToArray)

            'create LINQ query
            Dim JoinQuery = _
                From a In leftDt.AsEnumerable _
                Group Join tempb In rightDt.AsEnumerable _
                    On a.Field(Of String)(leftColumn) Equals tempb.Field(Of String)(rightColumn) _
                Into Group _
                From b In Group.DefaultIfEmpty _
                Select If(b Is Nothing, a.ItemArray, a.ItemArray.Concat(b.ItemArray.Where(Function(v, i) Not LeftColumns.Any(Function(y) RightColumns(i).ColumnName = y.ColumnName))).ToArray)

            'project into the final DataTable
            For Each RowValues As Object() In JoinQuery
                ' Each value array lines up with dt_result's columns because the query skips
                ' exactly the right columns that AddRange left out.
                dt_result.Rows.Add(RowValues)
            Next

            Return dt_result

        Catch ex As Exception
            Throw modLogger.Logger.LogException(ex, "")
        Finally
            modLogger.Logger.Log("Exit")
        End Try

    End Function

    ''' <summary>
    ''' Inner join on String keys: only left rows with at least one matching right row appear, once
    ''' per match, and rows with DBNull keys on either side drop out. Example: left keys A and B
    ''' with right keys A, A and C give two rows, both for A.
    ''' </summary>
    Public Function Join_StringField(leftDt As DataTable, rightDt As DataTable, leftColumn As String, rightColumn As String) As DataTable

        Try
            modLogger.Logger.Log("Enter")

            'check join columns
            If Not leftDt.Columns.Contains(leftColumn) Then Throw New Exception("Missing Column: " & leftColumn)
            If Not rightDt.Columns.Contains(rightColumn) Then Throw New Exception("Missing Column: " & rightColumn)

            'left columns plus the right columns not already there
            Dim dt_result As DataTable = leftDt.Clone
            Dim RightColumns = rightDt.Columns.OfType(Of DataColumn).Select(Function(dc) New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList
            Dim LeftColumns = leftDt.Columns.OfType(Of DataColumn).Select(Function(dc) New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).ToList
            ' When the two key columns share a name, the right key is dropped from the result;
            ' with different names, both key columns appear.
            dt_result.Columns.AddRange(RightColumns.Where(Function(x) Not LeftColumns.Any(Function(y) x.ColumnName = y.ColumnName)).ToArray)

            'create LINQ query
            Dim JoinQuery = _
                From a In leftDt.AsEnumerable _
                Join tempb In rightDt.AsEnumerable _
                    On a.Field(Of String)(leftColumn) Equals tempb.Field(Of String)(rightColumn) _
                Select a.ItemArray.Concat(tempb.ItemArray.Where(Function(v, i) Not LeftColumns.Any(Function(y) RightColumns(i).ColumnName = y.ColumnName))).ToArray

            'project into the final DataTable
            For Each RowValues As Object() In JoinQuery
                ' Every array has full width, since each comes from a matched pair, so no column
                ' falls back to its default.
                dt_result.Rows.Add(RowValues)
            Next

            Return dt_result

        Catch ex As Exception
            Throw modLogger.Logger.LogException(ex, "")
        Finally
            modLogger.Logger.Log("Exit")
        End Try

    End Function

#End Region

#Region "DataRows GroupBy Sum"

    ''' <summary>
    ''' Groups an array of rows on two String columns and totals a Decimal column, returning the
    ''' rows of a new table. The input rows may come from any table that has the three named
    ''' columns; a DBNull or non-Decimal amount makes Field(Of Decimal) throw InvalidCastException.
    ''' An empty array returns an empty array.
    ''' </summary>
    Public Function DataRowsGroupBy_Sum(dataRows As DataRow(), groupByColumn As String, groupByColumn2 As String, sumColumnDecimal As String) As DataRow()

        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2, GetType(String))
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = dataRows.AsEnumerable

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of String)(groupByColumn2)}.GroupByCol_2 _
            Into ProductGroups = Group _
            Select GroupedRow, SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(sumColumnDecimal)), GroupByCol_2, ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            ' Groups come out in order of each key pair's first appearance in the array.
            dt_group.Rows.Add(MyData.GroupedRow, MyData.GroupByCol_2, MyData.SumColumn)
        Next

        ' Select with no filter returns every row of dt_group in insertion order, so the result is
        ' unsorted. The rows stay attached to dt_group, whose schema is reachable through each
        ' row's Table.
        Return dt_group.Select

    End Function

    ''' <summary>
    ''' Three-key version of the array overload, chosen by an array followed by four strings: three
    ''' String keys, then the Decimal column to total. Example: rows (a, b, c, 1), (a, b, c, 2), (a,
    ''' b, d, 5) give (a, b, c, 3) and (a, b, d, 5).
    ''' </summary>
    Public Function DataRowsGroupBy_Sum(dataRows As DataRow(), groupByColumn As String, groupByColumn2 As String, groupByColumn3 As String, sumColumnDecimal As String) As DataRow()

        '"declare variables"
        Dim dt_group As New DataTable
        dt_group.Columns.Add(groupByColumn, GetType(String))
        dt_group.Columns.Add(groupByColumn2, GetType(String))
        dt_group.Columns.Add(groupByColumn3, GetType(String))
        dt_group.Columns.Add(sumColumnDecimal, GetType(Decimal))

        'create a typed enumerable
        Dim EnumTable = dataRows.AsEnumerable

        'create LINQ query
        Dim GroupbyQuery = _
            From MyRow In EnumTable _
            Group MyRow By _
                GroupedRow = New With {.GroupByCol = MyRow.Field(Of String)(groupByColumn)}.GroupByCol, _
                GroupByCol_2 = New With {.GroupByCol_2 = MyRow.Field(Of String)(groupByColumn2)}.GroupByCol_2, _
                GroupByCol_3 = New With {.GroupByCol_3 = MyRow.Field(Of String)(groupByColumn3)}.GroupByCol_3 _
            Into ProductGroups = Group _
            Select GroupedRow, SumColumn = ProductGroups.Sum(Function(row) row.Field(Of Decimal)(sumColumnDecimal)), GroupByCol_2, GroupByCol_3, ProductGroups

        'project into the final DataTable
        For Each MyData In GroupbyQuery
            dt_group.Rows.Add(MyData.GroupedRow, MyData.GroupByCol_2, MyData.GroupByCol_3, MyData.SumColumn)
        Next

        ' Returns the grouped rows in first-appearance order, as the two-key version does.
        Return dt_group.Select

    End Function

#End Region

End Module
