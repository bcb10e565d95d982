''' <summary>
''' The handler's grid side, called as the host's grid and form call it.
''' </summary>
Public Class GridTests

    Private efd As EddFormatDefinition
    ''' <summary>
    ''' Set up by Host.Wire; form is passed to each grid event as the host would pass it.
    ''' </summary>
    Private ReadOnly handler As JALLABEX2Handler = Host.Wire(efd)
    Private ReadOnly form As New EdpForm

    Private Function Cell(ByVal section As String, ByVal index As Integer, ByVal key As String) As GridCell
        ' Wraps the section's default-view row at index so that a grid event can be raised on one
        ' cell.
        Return New GridRow(efd.Tables(section).DefaultView(index)).Cells(key)
    End Function

    ''' <summary>
    ''' Answers the next modal file dialog: picks the file, or cancels for Nothing.
    ''' </summary>
    Private Sub Answer(ByVal fileName As String)
        ' A WinForms timer ticks on the UI thread, so it fires while the modal dialog's message
        ' loop runs. It must be started before the call that opens the dialog, because that call
        ' blocks until the dialog closes.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                timer.Stop()
                ' The last open form is taken to be the dialog just shown.
                Dim dialog As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                ' The editable drop-down combo is the file-name box.
                If fileName IsNot Nothing Then dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = If(fileName Is Nothing, "Cancel", "Open")).PerformClick()
            End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub AfterCellUpdateRechecksTheDependentCellsOfTheEditedSection()
        ' Three sections, each edited below to see which of its cells the handler rechecks.
        Assert.True(Host.OpenXml(handler, efd,
            {"TestResultQC_v4", "sys_sample_code result_value result_unit result_type_code detect_flag interpreted_qualifiers", "S-1|5|ug/l|TRG|Y|J"},
            {"Location_v4", "sys_loc_code latitude longitude coord_sys_desc", "L-1|40|-75|LL"},
            {"VI_Outdoor_Locations_v4", "sys_loc_code building_loc_type_code", "V-1|INDOOR"}))
        Dim flag As GridCell = Cell("TestResultQC_v4", 0, "detect_flag")
        flag.Value = "N"
        ' Switching detect_flag to N rechecks the value, limit and qualifier cells of the same
        ' row.
        handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(flag), form)
        Assert.StartsWith("[28]", flag.Row.Cells("result_value").ErrorText)
        Assert.StartsWith("[5]", flag.Row.Cells("reporting_detection_limit").ErrorText)
        Assert.StartsWith("[26]", flag.Row.Cells("interpreted_qualifiers").ErrorText)
        Dim latitude As GridCell = Cell("Location_v4", 0, "latitude")
        latitude.Value = "10"
        ' Editing latitude alone also rechecks longitude, which now gets 11.
        handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(latitude), form)
        Assert.StartsWith("[11]", latitude.Row.Cells("longitude").ErrorText)
        Dim outdoor As GridCell = Cell("VI_Outdoor_Locations_v4", 0, "sys_loc_code")
        handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(outdoor), form)
        Assert.Equal("", outdoor.Row.Cells("building_loc_type_code").ErrorText)
    End Sub

    <Fact>
    Public Sub ClickCellButtonAttachesThePickedFile()
        Dim files As EddTable = efd.GetTable("Files_v4")
        CType(files.Columns("file_type"), EddColumn).Lookup = New EddLookup(efd.package.Tables("rt_file_type"), "file_type")
        ' The lookup to rt_file_type is set before load, as the host would set it.
        Assert.True(Host.OpenXml(handler, efd, {"Files_v4", "file_name", "old.txt", "old.doc"}))
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim pdf As String = Path.Combine(folder, "a.PDF")
        File.WriteAllText(pdf, "report")
        File.WriteAllText(Path.Combine(folder, "b.txt"), "notes")
        ' Each Answer is queued before the click that opens the dialog.
        Answer(pdf)
        handler.Grid_ClickCellButton(Nothing, New CellEventArgs(Cell("Files_v4", 0, "file_name")), form)
        Answer(Path.Combine(folder, "b.txt"))
        handler.Grid_ClickCellButton(Nothing, New CellEventArgs(Cell("Files_v4", 1, "file_name")), form)
        ' Cancelling leaves row 1 as b.txt.
        Answer(Nothing)
        handler.Grid_ClickCellButton(Nothing, New CellEventArgs(Cell("Files_v4", 1, "file_name")), form)
        Dim row As DataRow = files.Rows(0)
        ' The picked file fills in the name, the lower-cased extension as type, the creation time
        ' and the Base64 content.
        Assert.Equal({"a.PDF", ".pdf", File.GetCreationTime(pdf).ToString(), Convert.ToBase64String(File.ReadAllBytes(pdf))}, {row("file_name"), row("file_type"), row("file_date"), row("content")})
        Assert.Equal({"b.txt", ".txt"}, {files.Rows(1)("file_name"), files.Rows(1)("file_type")})
    End Sub

    <Fact>
    Public Sub SetupOpenFileDialogTitlesItAndAddsTheSupersetFilter()
        Using dialog As New OpenFileDialog With {.Filter = "Text (*.txt)|*.txt", .Multiselect = True}
            ' The title is built from the format name passed in.
            handler.SetupOpenFileDialog(dialog, "SOLRELIX")
            Assert.Equal("Select SOLRELIX Data File", dialog.Title)
            Assert.False(dialog.Multiselect)
            Assert.Equal("Text (*.txt)|*.txt|Superset EDDs (*.clp.xls, *.clp.xlsx)|*.clp.xls;*.clp.xlsx", dialog.Filter)
        End Using
    End Sub

End Class
