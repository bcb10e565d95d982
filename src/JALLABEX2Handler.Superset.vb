' Loads a single-sheet workbook whose first row is a header, split into sample, result and batch
' sections by "break_1" and "break_2" marker columns, and moves its data into the handler's
' Sample, TestResultQC and Batch tables. LoadSuperset drives the flow. CreateDataSet first fills
' blank or lab sys_sample_code cells through CreateSysSampleCode, then splits the sheet into three
' tables and removes duplicate rows with SelectDistinct. PopulateSampleDate backfills missing
' sample dates from result rows before any values are copied. Each copied row passes through
' ConvertToDate and CLPRemap. GetSupersetTable reads every worksheet of a file into one table
' through OLE DB.
Option Strict On
Option Explicit On
Imports SyreRa.EDP.IO.ExcelFile
Imports SyreRa.Common
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports EDP = SyreRa.EDP

Partial Public Class JALLABEX2Handler
    Inherits SyreRa.EDP.EddCustomHandler


    'Method for combining multiple spreadsheet sheets into a single dataset (table) to persist to the database.
    Public Function LoadSuperset(ByVal xlsFilename As String, ByRef Efd As SyreRa.EDP.EddFormatDefinition) As Boolean
        ' The first table of the imported workbook is taken as the whole superset sheet. Its row 0
        ' holds the headers and later rows hold data.
        Dim firstSheet As DataTable = ImportWorkbook(xlsFilename).Tables(0)
        Try
            If firstSheet Is Nothing OrElse firstSheet.Rows.Count = 0 Then
                Return False
            End If

            ' Splits the sheet at the break markers into tables named "sample", "results" and
            ' "batch". These tables are keyed by the lowercased header text.
            Dim ds As DataSet = CreateDataSet(firstSheet)
            Dim newRow As DataRow
            Dim cv As String

            ' The three target tables are opened here and closed by the FinalizeLoad calls after
            ' all rows are added, so rows must be added only between these two points.
            Sample.InitializeLoad()
            TestResultQC.InitializeLoad()
            Batch.InitializeLoad()

            ' Must run before the sample rows are copied, because it writes dates into the sheet's
            ' sample table that the copy loop then reads.
            PopulateSampleDate(ds)

            With ds.Tables("sample")
                For Each row As DataRow In .Rows
                    newRow = Sample.NewRow
                    ' Walks the target's columns. For each EddColumn it first looks for a sheet
                    ' column with exactly the same name. Failing that, it takes the sheet column
                    ' at the same position, but only if the names pass IsSimilar. Blank or
                    ' whitespace cells are skipped, so the target keeps its default value for
                    ' them.
                    For cid As Integer = 0 To Sample.Columns.Count - 1
                        Dim colName As String = Sample.Columns(cid).ColumnName
                        If TypeOf Sample.Columns(colName) Is SyreRa.EDP.EddColumn Then

                            If .Columns.Contains(colName) Then

                                If row(colName).ToString.Trim.Length > 0 Then
                                    ' Numeric spreadsheet dates are turned into date or time
                                    ' values before being stored as text. A single leading
                                    ' apostrophe is then removed from the stored value.
                                    cv = CStr(ConvertToDate(row(colName).ToString, DirectCast(Sample.Columns(colName), SyreRa.EDP.EddColumn)))
                                    If cv.StartsWith("'") Then
                                        newRow(colName) = cv.Substring(1)
                                    Else
                                        newRow(colName) = cv
                                    End If
                                End If
                            ElseIf cid < .Columns.Count AndAlso IsSimilar(colName, .Columns(cid).ColumnName) Then
                                If row(cid).ToString.Trim.Length > 0 Then
                                    cv = CStr(ConvertToDate(row(cid).ToString, DirectCast(Sample.Columns(colName), SyreRa.EDP.EddColumn)))
                                    If cv.StartsWith("'") Then
                                        newRow(colName) = cv.Substring(1)
                                    Else
                                        newRow(colName) = cv
                                    End If
                                End If
                            End If
                        End If
                    Next
                    'If non-empty row exists...
                    If Not IsEmptyRow(newRow) Then
                        ' Rows that IsEmptyRow judges empty are dropped. All other rows get the
                        ' fixed value substitutions from CLPRemap before being added.
                        Sample.Rows.Add(CLPRemap(newRow)) 'for all other columns not defined in the superset, we will use default values if available.  
                    End If
                Next
            End With

            ' Uses the same exact-name-then-position matching as the sample loop, here between the
            ' sheet's result section and TestResultQC.
            With ds.Tables("results")
                For Each row As DataRow In .Rows
                    newRow = TestResultQC.NewRow
                    For cid As Integer = 0 To TestResultQC.Columns.Count - 1
                        Dim colName As String = TestResultQC.Columns(cid).ColumnName
                        If TypeOf TestResultQC.Columns(colName) Is SyreRa.EDP.EddColumn Then
                            If .Columns.Contains(colName) Then

                                If row(colName).ToString.Trim.Length > 0 Then
                                    cv = CStr(ConvertToDate(row(colName).ToString, DirectCast(TestResultQC.Columns(colName), SyreRa.EDP.EddColumn)))
                                    If cv.StartsWith("'") Then
                                        newRow(colName) = cv.Substring(1)
                                    Else
                                        newRow(colName) = cv
                                    End If
                                End If
                            ElseIf cid < .Columns.Count AndAlso IsSimilar(colName, .Columns(cid).ColumnName) Then
                                If row(cid).ToString.Trim.Length > 0 Then
                                    cv = CStr(ConvertToDate(row(cid).ToString, DirectCast(TestResultQC.Columns(colName), SyreRa.EDP.EddColumn)))
                                    If cv.StartsWith("'") Then
                                        newRow(colName) = cv.Substring(1)
                                    Else
                                        newRow(colName) = cv
                                    End If
                                End If
                            End If
                        End If

                    Next
                    If Not IsEmptyRow(newRow) Then
                        TestResultQC.Rows.Add(CLPRemap(newRow)) 'for all other columns not defined in the superset, we will use default values if available.  
                    End If
                Next
            End With

            ' Uses the same matching as the loops above, here between the sheet's deduplicated
            ' batch section and Batch.
            With ds.Tables("batch")
                For Each row As DataRow In .Rows
                    newRow = Batch.NewRow
                    For cid As Integer = 0 To Batch.Columns.Count - 1
                        Dim colName As String = Batch.Columns(cid).ColumnName
                        If TypeOf Batch.Columns(colName) Is SyreRa.EDP.EddColumn Then
                            If .Columns.Contains(colName) Then

                                If row(colName).ToString.Trim.Length > 0 Then
                                    cv = CStr(ConvertToDate(row(colName).ToString, DirectCast(Batch.Columns(colName), SyreRa.EDP.EddColumn)))
                                    If cv.StartsWith("'") Then
                                        newRow(colName) = cv.Substring(1)
                                    Else
                                        newRow(colName) = cv
                                    End If
                                End If
                            ElseIf cid < .Columns.Count AndAlso IsSimilar(colName, .Columns(cid).ColumnName) Then
                                If row(cid).ToString.Trim.Length > 0 Then
                                    cv = CStr(ConvertToDate(row(cid).ToString, DirectCast(Batch.Columns(colName), SyreRa.EDP.EddColumn)))
                                    If cv.StartsWith("'") Then
                                        newRow(colName) = cv.Substring(1)
                                    Else
                                        newRow(colName) = cv
                                    End If
                                End If
                            End If
                        End If

                    Next
                    If Not IsEmptyRow(newRow) Then
                        Batch.Rows.Add(CLPRemap(newRow)) 'for all other columns not defined in the superset, we will use default values if available.  
                    End If
                Next
            End With


            Sample.FinalizeLoad()
            TestResultQC.FinalizeLoad()
            Batch.FinalizeLoad()

            ' Succeeds when at least one of the three targets received a row. Any exception is
            ' shown to the user, and the load then reports failure.
            Return Sample.Rows.Count > 0 OrElse TestResultQC.Rows.Count > 0 OrElse Batch.Rows.Count > 0

        Catch ex As Exception
            Message.Show(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only columns defined as DateTime with an OADate, DateOnly or TimeOnly kind are converted.
    ''' Any other value, non-numeric text or out-of-range number is returned unchanged.
    ''' </summary>
    Private Function ConvertToDate(ByVal value As String, ByVal column As SyreRa.EDP.EddColumn) As Object
        If column.DefinedTypeName = "DateTime" AndAlso (column.DateTimeType = SyreRa.EDP.EddColumn.DateTimeTypes.OADate OrElse column.DateTimeType = SyreRa.EDP.EddColumn.DateTimeTypes.DateOnly) Then
            Dim oaDate As Double
            ' The cell text is parsed with the current culture. For example, "1.5" becomes noon on
            ' the day after the OLE Automation base date.
            If Double.TryParse(value, oaDate) Then
                Try
                    Return DateTime.FromOADate(oaDate)
                Catch ex As Exception
                    Return value
                End Try
            End If
        ElseIf column.DefinedTypeName = "DateTime" AndAlso column.DateTimeType = SyreRa.EDP.EddColumn.DateTimeTypes.TimeOnly Then
            Dim oaDate As Double
            If Double.TryParse(value, oaDate) Then
                Try
                    ' TimeOnly keeps just the fractional day as a time string. For example, 0.25
                    ' gives "06:00:00".
                    Return DateTime.FromOADate(oaDate).TimeOfDay.ToString
                Catch ex As Exception
                    Return value
                End Try
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Builds a regular expression from text2 and tests it against text1 without anchors. Each
    ''' underscore-separated word is followed by ".*", and each space inside a word may match an
    ''' underscore, a space or nothing. For example, text2 "sys_sample_code" gives
    ''' "sys.*sample.*code.*", which matches text1 "sys_sample_code". The words are used as regex
    ''' text as they stand.
    ''' </summary>
    Private Function IsSimilar(ByVal text1 As String, ByVal text2 As String) As Boolean
        Dim pattern As String = ""
        For Each word As String In text2.Split("_"c)
            word = word.Replace(" ", "(_| )?")
            pattern &= String.Format("{0}.*", word)
        Next
        Return Regex.IsMatch(text1, pattern)
    End Function

    ''' <summary>
    ''' Holds a latitude range and a longitude range as four public fields, all set in the
    ''' constructor.
    ''' </summary>
    Private Class BoundingBox
        Public lat_min As Double
        Public lat_max As Double
        Public long_min As Double
        Public long_max As Double

        Public Sub New(ByVal LatMin As Double, ByVal LatMax As Double, ByVal LongMin As Double, ByVal LongMax As Double)
            lat_min = LatMin
            lat_max = LatMax
            long_min = LongMin
            long_max = LongMax
        End Sub
    End Class
    'This function will be called and will perform specific changes when we encounter remapping for CLP reporting
    Private Function CLPRemap(ByVal newRow As DataRow) As DataRow
        If ContainsColumn(newRow.Table, "validator_qualifiers") AndAlso ContainsColumn(newRow.Table, "interpreted_qualifiers") AndAlso newRow.IsNull("interpreted_qualifiers") Then
            newRow("interpreted_qualifiers") = newRow("validator_qualifiers")
        End If
        If ContainsColumn(newRow.Table, "validated_yn") AndAlso newRow.IsNull("validated_yn") Then
            newRow("validated_yn") = "Y"
        End If
        If ContainsColumn(newRow.Table, "sample_matrix_code") AndAlso newRow.Item("sample_matrix_code").ToString.ToUpper = "SOIL" Then
            newRow("sample_matrix_code") = "SO"
        End If
        If ContainsColumn(newRow.Table, "test_type") AndAlso newRow.Item("test_type").ToString.ToUpper = "REINJECTION" Then
            newRow("test_type") = "REINJECT1"
        End If

        Return newRow
    End Function

    Private Function ContainsColumn(ByVal table As DataTable, ByVal columnName As String) As Boolean
        Return table.Columns.Contains(columnName)
    End Function

    ''' <summary>
    ''' Finds the sheet columns behind sys_sample_code, sample_date and sample_type_code in the
    ''' sample section, and behind sys_sample_code and analysis_date in the results section. It uses
    ''' the same exact-or-positional matching as LoadSuperset. If any of the five is not found, it
    ''' returns without changing anything.
    ''' </summary>
    Private Sub PopulateSampleDate(ByVal ds As DataSet)
        Dim analysisDate As String = String.Empty
        Dim sampleDate As String = String.Empty
        Dim sampleTypeCode As String = String.Empty
        Dim sysSampleCode As String = String.Empty
        Dim analysisSysSampleCode As String = String.Empty

        Dim sampleTable As DataTable = ds.Tables("sample")
        Dim resultTable As DataTable = ds.Tables("results")

        For id As Integer = 0 To Sample.Columns.Count - 1
            Dim colName As String = Sample.Columns(id).ColumnName
            Dim name As String = colName.ToLower()
            If name = "sys_sample_code" OrElse name = "sample_date" OrElse name = "sample_type_code" Then
                Dim similarColumn As String = String.Empty

                Dim isValid As Boolean = False

                If sampleTable.Columns.Contains(colName) Then
                    isValid = True
                    similarColumn = colName
                ElseIf (id < sampleTable.Columns.Count AndAlso IsSimilar(colName, sampleTable.Columns(id).ColumnName)) Then
                    isValid = True
                    similarColumn = sampleTable.Columns(id).ColumnName
                End If

                If isValid Then

                    Select Case colName.ToLower()
                        Case "sys_sample_code"
                            sysSampleCode = similarColumn
                        Case "sample_date"
                            sampleDate = similarColumn
                        Case "sample_type_code"
                            sampleTypeCode = similarColumn
                    End Select
                End If
            End If
        Next

        ' All three sample columns are needed. Otherwise the date backfill cannot identify rows or
        ' decide which ones qualify.
        If sysSampleCode.Length = 0 OrElse sampleDate.Length = 0 OrElse sampleTypeCode.Length = 0 Then
            Return
        End If

        For id As Integer = 0 To TestResultQC.Columns.Count - 1
            Dim colName As String = TestResultQC.Columns(id).ColumnName
            Dim name As String = colName.ToLower()
            If name = "sys_sample_code" OrElse name = "analysis_date" Then
                Dim similarColumn As String = String.Empty
                Dim isValid As Boolean = False

                If resultTable.Columns.Contains(colName) Then
                    isValid = True
                    similarColumn = colName
                ElseIf (id < resultTable.Columns.Count AndAlso IsSimilar(colName, resultTable.Columns(id).ColumnName)) Then
                    isValid = True
                    similarColumn = resultTable.Columns(id).ColumnName
                End If

                If isValid Then
                    Select Case colName.ToLower()
                        Case "sys_sample_code"
                            analysisSysSampleCode = similarColumn
                        Case "analysis_date"
                            analysisDate = similarColumn
                    End Select
                End If

            End If
        Next

        If (analysisSysSampleCode.Length = 0 OrElse analysisDate.Length = 0) Then
            Return
        End If


        ' A sample row is filled only when it has a code, has no date and has a type code other
        ' than "N". Its date is taken from the first matching result row that has an analysis
        ' date. For example, if the first result row for code S1 has no analysis date and the
        ' second does, the second row's value is copied.
        For Each sampleRow As DataRow In sampleTable.Rows
            If (Not sampleRow.IsNull(sysSampleCode) AndAlso sampleRow.IsNull(sampleDate) AndAlso Not sampleRow.Item(sampleTypeCode).ToString.ToUpper() = "N") Then
                ' Single quotes in the code are doubled so the value stays a valid string literal
                ' in the DataTable filter expression.
                Dim resultRows() As DataRow = resultTable.Select(String.Format("{0}='{1}'", analysisSysSampleCode, sampleRow.Item(sysSampleCode).ToString.Replace("'", "''")))
                If resultRows.Length > 0 Then
                    For Each resultRow As DataRow In resultRows
                        If Not resultRow.IsNull(analysisDate) Then
                            sampleRow(sampleDate) = resultRow(analysisDate)
                            Exit For
                        End If
                    Next

                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every worksheet with the Jet Excel provider. HDR=NO makes the first row ordinary data
    ''' with columns F1..Fn, and IMEX=1 reads mixed-type columns as text. Rows from all sheets are
    ''' filled into one DataTable. On error the message is shown and Nothing is returned.
    ''' </summary>
    Public Function GetSupersetTable(ByVal xlsFilename As String) As DataTable
        Dim oledbComm As New System.Data.OleDb.OleDbConnection
        Try
            Dim ds As New DataTable
            Dim dataAdptr As New System.Data.OleDb.OleDbDataAdapter
            Dim sb As New System.Text.StringBuilder

            Dim connectionBuilder As New System.Data.OleDb.OleDbConnectionStringBuilder
            connectionBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
            connectionBuilder.DataSource = xlsFilename
            connectionBuilder("Extended Properties") = "Excel 8.0;HDR=NO;IMEX=1"
            oledbComm.ConnectionString = connectionBuilder.ConnectionString
            oledbComm.Open()
            'get all the sheets
            Dim dbSchema As DataTable = oledbComm.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

            For Each row As DataRow In dbSchema.Rows
                ' Worksheet names end in "$", or in "$'" when the name is quoted. Other schema
                ' entries, such as named ranges, are skipped.
                If row("TABLE_NAME").ToString.EndsWith("$") OrElse row("TABLE_NAME").ToString.EndsWith("$'") Then

                    Dim colTable As DataTable = oledbComm.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, row("TABLE_NAME").ToString(), Nothing})
                    Dim colCount As Integer = colTable.Rows.Count

                    Dim f As Integer
                    ' For a sheet with 3 columns this builds
                    ' "IIF(LEN(F1)=0,NULL,F1),IIF(LEN(F2)=0,NULL,F2),IIF(LEN(F3)=0,NULL,F3),", so
                    ' empty cells come back as NULL. The trailing comma is removed next.
                    For f = 1 To colCount
                        sb.AppendFormat("IIF(LEN(F{0})=0,NULL,F{0}),", f)
                    Next

                    sb.Remove(sb.Length - 1, 1)
                    dataAdptr.SelectCommand = New System.Data.OleDb.OleDbCommand("SELECT " & sb.ToString & " FROM [" & row("TABLE_NAME").ToString & "] ", oledbComm)
                    dataAdptr.Fill(ds)
                    ' The builder is cleared after each sheet so the next sheet's column list
                    ' starts empty.
                    sb.Remove(0, sb.Length)
                End If
            Next

            oledbComm.Close()
            oledbComm.Dispose()
            Return ds
        Catch ex As Exception
            oledbComm.Dispose()
            Message.Show(ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits the sheet by position. Columns before "break_1" form the sample table, columns
    ''' between the two markers form the results table, and columns after "break_2" form the batch
    ''' table. The marker columns themselves are dropped. Headers have "#" removed and are
    ''' lowercased.
    ''' </summary>
    Private Function CreateDataSet(ByVal superSet As DataTable) As DataSet
        Dim result As New DataSet
        Dim dtSample As New DataTable("sample")
        Dim dtResults As New DataTable("results")
        Dim dtBatch As New DataTable("batch")

        Dim resultHeaderIndex As Integer = -1
        Dim batchHeaderIndex As Integer = -1

        'Add the columns from sheet1 to datatable 
        Dim rowSample As DataRow
        Dim rowResults As DataRow
        Dim rowBatch As DataRow
        Try
            ' Fills in sys_sample_code on the raw sheet before splitting, so every section that
            ' repeats that column gets the same derived code.
            CreateSysSampleCode(superSet)
            For iCol As Integer = 0 To superSet.Columns.Count - 1
                Dim columnName As String = superSet.Rows(0)(iCol).ToString.Replace("#", "").ToLower
                If columnName = "break_1" Then
                    resultHeaderIndex = iCol
                ElseIf columnName = "break_2" Then
                    batchHeaderIndex = iCol
                End If

                ' Because Not binds only to the first comparison, this branch means that break_1
                ' has been seen but break_2 has not yet.
                If Not (resultHeaderIndex = -1) And (batchHeaderIndex = -1) Then
                    If columnName = "break_1" Then Continue For
                    dtResults.Columns.Add(columnName)
                ElseIf batchHeaderIndex <> -1 Then       'fill data on BATCH TABLE
                    If columnName = "break_2" Then Continue For
                    dtBatch.Columns.Add(columnName)
                Else
                    dtSample.Columns.Add(columnName)                  'fill data on sample table
                End If
            Next
            'We have found the data row

            For iRow As Integer = 1 To superSet.Rows.Count - 1
                Dim rowLabID As String = superSet.Rows(iRow)(0).ToString
                If rowLabID.Length > 0 Then
                    ' Rows whose first cell begins with a control character are skipped. Empty
                    ' first cells are kept.
                    If Char.IsControl(CChar(rowLabID)) Then Continue For
                End If

                Dim RowData As DataRow = superSet.Rows(iRow)
                ' Without a break_1 marker no data rows are copied at all. Result and batch rows
                ' are copied only when break_2 is also present.
                If resultHeaderIndex = -1 Then
                    Exit For
                End If
                rowSample = dtSample.NewRow()
                For iCol As Integer = 0 To resultHeaderIndex - 1
                    rowSample(iCol) = RowData(iCol)
                Next iCol
                dtSample.Rows.Add(rowSample)

                If batchHeaderIndex <> -1 Then
                    rowResults = dtResults.NewRow()
                    For iCol As Integer = (resultHeaderIndex + 1) To batchHeaderIndex - 1
                        Dim realIndex As Integer = iCol - (resultHeaderIndex + 1)
                        rowResults(realIndex) = RowData(iCol)
                    Next iCol
                    dtResults.Rows.Add(rowResults)

                    rowBatch = dtBatch.NewRow()
                    For iCol As Integer = (batchHeaderIndex + 1) To superSet.Columns.Count - 1
                        Dim realIndex As Integer = iCol - (batchHeaderIndex + 1)
                        rowBatch(realIndex) = RowData(iCol)
                    Next iCol
                    dtBatch.Rows.Add(rowBatch)
                End If

            Next iRow
        Catch ex As Exception
            Message.Show(ex)
        End Try


        ' Sample rows are reduced to one per sys_sample_code. Batch rows are reduced to one per
        ' combination of the six listed fields. Result rows are kept as they are.
        result.Tables.Add(SelectDistinct(dtSample, New String() {"sys_sample_code"}))
        result.Tables(0).TableName = "sample"
        result.Tables.Add(dtResults)
        result.Tables(1).TableName = "results"
        result.Tables.Add(SelectDistinct(dtBatch, New String() {"sys_sample_code", "lab_anl_method_name", "analysis_date", "fraction", "test_type", "test_batch_type"}))
        result.Tables(2).TableName = "batch"
        Return result
    End Function

    ''' <summary>
    ''' Reads the header row to find every sys_sample_code column and the first sample_source,
    ''' sample_date, sample_matrix_code and sample_name columns. Nothing is changed unless a
    ''' sample_source column and at least one sys_sample_code column exist. Exceptions are caught
    ''' and ignored, which can leave rows already processed changed.
    ''' </summary>
    Private Sub CreateSysSampleCode(ByVal table As DataTable)
        Dim sampleSourceIndex As Integer = -1
        Dim sampleDateIndex As Integer = -1
        Dim sampleTypeCodeIndex As Integer = -1
        Dim sampleNameIndex As Integer = -1
        Dim sysSampleCodeIndex As New List(Of Integer)
        Try
            For iCol As Integer = 0 To table.Columns.Count - 1
                Dim colName As String = table.Rows(0).Item(iCol).ToString.ToLower
                If colName = "sys_sample_code" Then
                    sysSampleCodeIndex.Add(iCol)
                ElseIf colName = "sample_source" AndAlso sampleSourceIndex < 0 Then
                    sampleSourceIndex = iCol
                ElseIf colName = "sample_date" AndAlso sampleDateIndex < 0 Then
                    sampleDateIndex = iCol
                ElseIf colName = "sample_matrix_code" AndAlso sampleTypeCodeIndex < 0 Then
                    sampleTypeCodeIndex = iCol
                ElseIf colName = "sample_name" AndAlso sampleNameIndex < 0 Then
                    sampleNameIndex = iCol
                End If
            Next

            If sampleSourceIndex < 0 OrElse sysSampleCodeIndex.Count = 0 Then
                Return
            End If

            Dim date_value As String = String.Empty
            Dim sample_name As String = String.Empty
            Dim matrix_type As String = String.Empty

            For Each rowData As DataRow In table.Rows
                ' A row is rewritten when its source is "LAB" in any case, or when its first
                ' sys_sample_code cell is empty. The header row itself does not qualify, since its
                ' cells hold the header names.
                If (sampleSourceIndex >= 0 AndAlso rowData.Item(sampleSourceIndex).ToString.ToUpper = "LAB") OrElse rowData.Item(sysSampleCodeIndex(0)).ToString = String.Empty Then
                    If sampleDateIndex >= 0 Then date_value = rowData.Item(sampleDateIndex).ToString
                    If sampleTypeCodeIndex >= 0 Then matrix_type = rowData.Item(sampleTypeCodeIndex).ToString
                    If sampleNameIndex >= 0 Then sample_name = rowData.Item(sampleNameIndex).ToString
                    For Each sampleCodeIndex As Integer In sysSampleCodeIndex
                        Dim parsedDate As DateTime
                        ' The code is built as name_date_matrix and written into every
                        ' sys_sample_code column. A parseable date is written as eight digits,
                        ' month, day, then year. Otherwise the raw text is used, so name MW1, date
                        ' text "unknown" and matrix WG give "MW1_unknown_WG".
                        If DateTime.TryParse(date_value, parsedDate) Then
                            rowData.Item(sampleCodeIndex) = String.Format("{0}_{1}_{2}", sample_name, parsedDate.ToString("MMddyyyy"), matrix_type)
                        Else
                            rowData.Item(sampleCodeIndex) = String.Format("{0}_{1}_{2}", sample_name, date_value, matrix_type)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sorts the source rows by the key fields and keeps a row only when its key differs from the
    ''' last kept row. Because sorting puts equal keys next to each other, each key is kept once.
    ''' Example: keys B, A, A sort to A, A, B, which keeps the first A and B, giving 2 rows. All
    ''' columns are copied with their data types.
    ''' </summary>
    Public Shared Function SelectDistinct(ByVal SourceTable As DataTable,
                                   ByVal ParamArray FieldNames() As String) As DataTable
        If FieldNames Is Nothing OrElse FieldNames.Length = 0 Then _
            Throw New ArgumentNullException("FieldNames")

        ' Starts as all Nothing, so fieldValuesAreEqual reports a difference and the first sorted
        ' row is always kept.
        Dim lastValues(FieldNames.Length - 1) As Object
        Dim newTable As New DataTable

        For Each Field As DataColumn In SourceTable.Columns
            newTable.Columns.Add(Field.ColumnName, SourceTable.Columns(Field.ColumnName).DataType)
        Next

        For Each Row As DataRow In SourceTable.Select("",
                String.Join(", ", FieldNames))
            If Not fieldValuesAreEqual(lastValues, Row, FieldNames) _
                    Then

                newTable.Rows.Add(createRowClone(Row,
                        newTable.NewRow(), SourceTable))

                setLastValues(lastValues, Row, FieldNames)
            End If
        Next

        Return newTable
    End Function

    ''' <summary>
    ''' Compares the key values field by field with Equals and stops at the first difference. A slot
    ''' still holding Nothing counts as different.
    ''' </summary>
    Private Shared Function fieldValuesAreEqual(
                                ByVal lastValues() As Object,
                                ByVal currentRow As DataRow,
                                ByVal fieldNames() As String) As Boolean

        Dim areEqual As Boolean = True

        For i As Integer = 0 To fieldNames.Length - 1
            If lastValues(i) Is Nothing OrElse
                    Not lastValues(i).Equals(currentRow(
                    fieldNames(i))) Then

                areEqual = False
                Exit For
            End If
        Next

        Return areEqual
    End Function

    ''' <summary>
    ''' Copies every column of the source table by name into the new row, so the new row's table
    ''' must have at least those column names.
    ''' </summary>
    Private Shared Function createRowClone(
                    ByVal sourceRow As DataRow,
                    ByVal newRow As DataRow,
                    ByVal table As DataTable) As DataRow

        For Each col As DataColumn In table.Columns
            newRow(col.ColumnName) = sourceRow(col.ColumnName)
        Next

        Return newRow
    End Function

    ''' <summary>
    ''' Records the key of the row just kept, for the next comparison in SelectDistinct.
    ''' </summary>
    Private Shared Sub setLastValues(ByVal lastValues() As Object,
            ByVal sourceRow As DataRow, ByVal fieldNames() As String)

        For i As Integer = 0 To fieldNames.Length - 1
            lastValues(i) = sourceRow(fieldNames(i))
        Next
    End Sub


End Class
