''' <summary>
''' The acupoint jobs that go through the database, in one class so that they run one at a time.
''' Each test makes its own rows under names of its own.
''' </summary>
Public Class AcupointDatabaseTests

    ''' <summary>
    ''' A fixed time with no fraction of a second; the full-save test compares the stored create_dt
    ''' with it exactly.
    ''' </summary>
    Private ReadOnly Today As Date = New Date(2026, 12, 15, 10, 30, 0)

    Private Shared Function Unique() As String
        ' Eight hex characters of a new Guid, so names and consultation numbers do not meet rows
        ' left by other tests or earlier runs.
        Return Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Private Shared Sub Exec(ByVal sSQL As String, ByVal ParamArray values() As Object)
        ' Values are bound in order as @p0, @p1 and so on, and one value may be used more than
        ' once in the text.
        Dim cmd As New MySqlCommand(sSQL)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        ' Runs on the same connection name as the library's queries; a failed insert is logged as
        ' "test data" and fails the test.
        Assert.True(New DLL_Connection.clsDB().bExNonQuery(cmd, True, "test data", "tcma"))
    End Sub

    ''' <summary>
    ''' A consultation as the form holds it: the header and detail views that the library reads
    ''' for a new consultation, with a header row for each id and a detail row for each
    ''' "header id/detail id".
    ''' </summary>
    Private Shared Function Consultation(ByVal acup As DLL_Acupoint.clsAcupoint, ByVal sConsultNo As String, ByVal sHeaders() As String, ByVal ParamArray sDetails() As String) As DataView()
        ' A consultation number not yet used reads back no rows, but gives tables with the columns
        ' the library's queries select.
        Dim dtList As DataTable = acup.RefreshPatAcupList(sConsultNo).DataTable
        Dim dtDtl As DataTable = acup.RefreshPatAcupDtl(sConsultNo).DataTable
        For Each sId As String In sHeaders
            ' Rows added this way have no Original version, so FindMethod treats any method name
            ' in them as newly set.
            Dim row As DataRow = dtList.NewRow
            row("acup_id") = sId
            dtList.Rows.Add(row)
        Next
        For i As Integer = 0 To sDetails.Length - 1
            Dim row As DataRow = dtDtl.NewRow
            ' "3/2" gives header id "3" and detail id "2".
            row("acup_id") = sDetails(i).Split("/"c)(0)
            row("acupDtl_id") = sDetails(i).Split("/"c)(1)
            ' The counter runs across all details, so "1/1", "1/2" get LU0 with order 0 and LU1
            ' with order 1.
            row("acupDtl_grp_id") = "LU"
            row("acupDtl_main_id") = "LU" & i
            row("acupDtl_order") = i
            dtDtl.Rows.Add(row)
        Next
        ' Index 0 is the header view, index 1 the detail view.
        Return {dtList.DefaultView, dtDtl.DefaultView}
    End Function

    Private Shared Function Ids(ByVal dt As DataTable, ByVal sColumns As String) As String
        ' Columns of a row are joined by "/", rows by " ", and a null becomes "", e.g.
        ' "1/1/LU0/0/" for a detail with no position.
        Return String.Join(" ", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", sColumns.Split(","c).Select(Function(c) r(c).ToString))))
    End Function

    <Fact>
    Public Sub DetailSaveFillsAllMethodNamesFromTheMethodRowsReadAtStart()
        Dim sName As String = Unique()
        ' One method row with a name in each language, all unique to this test.
        Exec("INSERT INTO acupoint_method (acupMethod_name_tc, acupMethod_name_sc, acupMethod_name_en) VALUES (@p0, @p1, @p2)", "針" & sName, "针" & sName, "Needle " & sName)
        ' In sc, the grid's dropdown would set only acupDtl_method_sc.
        Dim acup As New DLL_Acupoint.clsAcupoint("sc", 1)
        Dim sConsultNo As String = Unique()
        Dim dv() As DataView = Consultation(acup, sConsultNo, {"1"}, "1/1")
        ' Only the sc name is set, as the dropdown would set it.
        dv(1)(0)("acupDtl_method_sc") = "针" & sName

        Assert.True(acup.SaveAcupointDtl(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(1), "nurse", Today, New DLL_Connection.clsDB))

        Dim saved As DataTable = acup.RefreshPatAcupDtl(sConsultNo).DataTable
        ' The tc and en names, never set on the row, came from the method row.
        Assert.Equal("針" & sName & "/针" & sName & "/Needle " & sName, Ids(saved, "acupDtl_method_tc,acupDtl_method_sc,acupDtl_method_en"))
    End Sub

    <Fact>
    Public Sub FullSaveSavesEveryHeaderAndDetailAndTheRefreshesReturnThem()
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)
        Dim sConsultNo As String = Unique()
        ' Two headers; both details belong to header 1.
        Dim dv() As DataView = Consultation(acup, sConsultNo, {"1", "2"}, "1/1", "1/2")
        ' Only the second detail gets a position, so the first is saved with none.
        dv(1)(1)("acupDtl_position") = "L"

        Assert.True(acup.Full_SaveAcupoint(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(0), dv(1), "nurse", Today, New DLL_Connection.clsDB))

        ' Every header carries the consultation fields passed to the save, not values from the
        ' view.
        Assert.Equal("1/P1/R1/Dr Lee/CMP1/nurse 2/P1/R1/Dr Lee/CMP1/nurse", Ids(acup.RefreshPatAcupList(sConsultNo).DataTable, "acup_id,pat_no,reg_no,staff_name,cmp_code,create_by"))
        Assert.Equal(Today, acup.RefreshPatAcupList(sConsultNo).DataTable.Rows(0)("create_dt"))
        ' The empty last field is the first detail's missing position.
        Assert.Equal("1/1/LU0/0/ 1/2/LU1/1/L", Ids(acup.RefreshPatAcupDtl(sConsultNo).DataTable, "acup_id,acupDtl_id,acupDtl_main_id,acupDtl_order,acupDtl_position"))
    End Sub

    <Fact>
    Public Sub SaveAcupointSavesOnlyHeadersWithDetailsAndSaveAcupointDtlEveryDetail()
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)
        Dim sConsultNo As String = Unique()
        ' Header 2 has no detail.
        Dim dv() As DataView = Consultation(acup, sConsultNo, {"1", "2", "3"}, "1/1", "3/1", "3/2")

        ' The headers and the details are saved by separate calls here.
        Assert.True(acup.SaveAcupoint(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(0), dv(1), "nurse", Today, New DLL_Connection.clsDB))
        Assert.True(acup.SaveAcupointDtl(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(1), "nurse", Today, New DLL_Connection.clsDB))

        ' Header 2, having no detail, is not saved.
        Assert.Equal("1 3", Ids(acup.RefreshPatAcupList(sConsultNo).DataTable, "acup_id"))
        Assert.Equal("1/1 3/1 3/2", Ids(acup.RefreshPatAcupDtl(sConsultNo).DataTable, "acup_id,acupDtl_id"))
    End Sub

    <Fact>
    Public Sub DeleteAcupointRemovesOneConsultationAndLeavesAnother()
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)
        ' Two consultations saved alike, so the delete can be checked against the one that must
        ' stay.
        Dim sGone As String = Unique(), sKept As String = Unique()
        For Each sConsultNo As String In {sGone, sKept}
            Dim dv() As DataView = Consultation(acup, sConsultNo, {"1"}, "1/1")
            Assert.True(acup.Full_SaveAcupoint(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(0), dv(1), "nurse", Today, New DLL_Connection.clsDB))
        Next

        Assert.True(acup.DeleteAcupoint(sGone, New DLL_Connection.clsDB))

        ' A sum of zero means neither table has a row left for the deleted consultation.
        Assert.Equal(0, acup.RefreshPatAcupList(sGone).DataTable.Rows.Count + acup.RefreshPatAcupDtl(sGone).DataTable.Rows.Count)
        ' The other consultation still has its header 1 and detail 1/1.
        Assert.Equal("1 1/1", Ids(acup.RefreshPatAcupList(sKept).DataTable, "acup_id") & " " & Ids(acup.RefreshPatAcupDtl(sKept).DataTable, "acup_id,acupDtl_id"))
    End Sub

    <Fact>
    Public Sub SaveThatFailsInTheDatabaseReturnsFalseAndWritesTheLog()
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)
        Dim sConsultNo As String = Unique()
        Dim dv() As DataView = Consultation(acup, sConsultNo, {"1"}, "1/1")
        ' The first save puts the header in the database, so saving it again repeats its key.
        Assert.True(acup.Full_SaveAcupoint(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(0), dv(1), "nurse", Today, New DLL_Connection.clsDB))

        ' The same headers again: the database refuses the duplicate key.
        Assert.False(acup.SaveAcupoint(sConsultNo, "P1", "R1", "Dr Lee", "CMP1", dv(0), dv(1), "nurse", Today, New DLL_Connection.clsDB))
        ' The error log is shared by all tests, so only text tied to this test's unique
        ' consultation number is looked for.
        Assert.Contains("Duplicate entry '" & sConsultNo, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "error.log")))
    End Sub

    <Fact>
    Public Sub RefreshesReturnGroupsAcupointsMethodsAndPositions()
        Dim sId As String = Unique()
        ' A group row and an acupoint row under the same unique id, so the acupoint belongs to the
        ' group.
        Exec("INSERT INTO acupoint_group (acupGrp_id, acupGrp_name_tc, acupGrp_name_sc, acupGrp_name_en) VALUES (@p0, '肺經', '肺经', 'Lung')", sId)
        Exec("INSERT INTO acupoint_main (acupMain_id, acupGrp_id, acupMain_name_tc, acupMain_pinyin, acupMain_stk_no) VALUES (@p0, @p0, '中府', 'Zhongfu', 7)", sId)
        ' Two method rows, so the filtered refresh can be seen to leave one out.
        Exec("INSERT INTO acupoint_method (acupMethod_name_en) VALUES (@p0), (@p1)", "Moxa " & sId, "Cup " & sId)
        Exec("INSERT INTO acupoint_position (acupPos_name_en) VALUES (@p0)", "Left " & sId)
        Dim acup As New DLL_Acupoint.clsAcupoint("en", 1)

        ' RefreshAcupoint("1") gives the groups and RefreshAcupoint("", "1") the acupoints; each
        ' must hold this test's row once.
        Assert.Equal(1, acup.RefreshAcupoint("1").DataView.Cast(Of DataRowView).Count(Function(r) r("acupGrp_id") = sId And r("acupGrp_name_en") = "Lung"))
        Assert.Equal(1, acup.RefreshAcupoint("", "1").DataView.Cast(Of DataRowView).Count(Function(r) r("acupMain_id") = sId And r("acupMain_stk_no") = 7))
        ' The where text reaches the query as it stands and keeps only the Moxa row.
        Assert.Equal("Moxa " & sId, Ids(acup.RefreshAcupMethod("acupMethod_name_en = 'Moxa " & sId & "'"), "acupMethod_name_en"))
        ' Unfiltered, so other rows can be present and only inclusion is checked.
        Assert.Contains("Left " & sId, Ids(acup.RefreshAcupPosition, "acupPos_name_en"))
    End Sub

    <Fact>
    Public Sub ChartRowsComeBackAndTheirBytesBecomeABitmap()
        Dim png As New IO.MemoryStream
        ' A 40 by 30 PNG held in memory, stored below as the chart image.
        Using chart As New Bitmap(40, 30)
            chart.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim sName As String = Unique()
        Exec("INSERT INTO acupoint_flash (acupFlash_name, acupFlash_image) VALUES (@p0, @p1)", sName, png.ToArray)
        ' The spot takes the generated id of the chart through the chart's unique name, which also
        ' serves as its acupoint id.
        Exec("INSERT INTO acupoint_flash_dtl (acupFlash_id, acupMain_id, acupFlashDtl_x, acupFlashDtl_y) SELECT acupFlash_id, @p0, 12, 34 FROM acupoint_flash WHERE acupFlash_name = @p0", sName)
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)

        ' Single fails the test unless exactly one row matches.
        Dim chartRow As DataRow = acup.RefreshAcupointFlash.DataTable.Select("acupFlash_name = '" & sName & "'").Single
        Dim spot As DataRow = acup.RefreshAcupointFlashDtl.DataTable.Select("acupMain_id = '" & sName & "'").Single
        Assert.Equal(chartRow("acupFlash_id"), spot("acupFlash_id"))
        ' The stored bytes must decode back to a picture of the original size.
        Assert.Equal(New Size(40, 30), acup.GetImageFromByteArray(chartRow("acupFlash_image")).Size)
    End Sub

    <Fact>
    Public Sub DetailGridHasItsColumnsInEachLanguageAndShowsTheListsOnlyForDBType1()
        Dim sName As String = Unique()
        Exec("INSERT INTO acupoint_method (acupMethod_name_tc, acupMethod_name_sc, acupMethod_name_en) VALUES (@p0, @p1, @p2)", "灸" & sName, "灸" & sName & "s", "Moxa " & sName)
        Exec("INSERT INTO acupoint_position (acupPos_name_tc, acupPos_name_sc, acupPos_name_en) VALUES (@p0, @p1, @p2)", "左" & sName, "左" & sName & "s", "Left " & sName)
        ' For each language: the group and acupoint header texts, then the method and position
        ' names expected last in the dropdowns.
        Dim names As New Dictionary(Of String, String()) From {{"tc", {"經絡", "穴位", "灸" & sName, "左" & sName}}, {"sc", {"经络", "穴位", "灸" & sName & "s", "左" & sName & "s"}}, {"en", {"Meridian", "Acupoint", "Moxa " & sName, "Left " & sName}}}

        For Each sLang As String In names.Keys
            Dim acup As New DLL_Acupoint.clsAcupoint(sLang, 1)
            ' The current language's copy of each name column comes first, then the other two.
            Dim sOrder() As String = names.Keys.OrderBy(Function(l) l <> sLang).ToArray
            ' For "sc", three("acupDtl_grp_") gives
            ' "acupDtl_grp_sc,acupDtl_grp_tc,acupDtl_grp_en".
            Dim three = Function(sColumn As String) String.Join(",", sOrder.Select(Function(l) sColumn & l))
            Dim sLayout As String = "acup_id,acupDtl_id," & three("acupDtl_grp_") & "," & three("acupDtl_main_") & ",acupDtl_grp_id,acupDtl_main_id,acupDtl_order," & three("acupDtl_method_") & ",acupDtl_position"

            Dim hidden As New DataGridView
            ' With "0" the grid keeps every column, but only the group and acupoint names are
            ' visible.
            acup.AddAcupDetailColumns(hidden, "0")
            Assert.Equal(sLayout, String.Join(",", hidden.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DataPropertyName)))
            Assert.Equal(names(sLang)(0) & "/" & names(sLang)(1), String.Join("/", hidden.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.HeaderText)))

            Dim shown As New DataGridView
            ' With "1" the method and position dropdowns are shown.
            acup.AddAcupDetailColumns(shown, "1")
            Dim method As DataGridViewComboBoxColumn = shown.Columns("acupDtl_method_" & sLang)
            Dim position As DataGridViewComboBoxColumn = shown.Columns("acupDtl_position")
            Assert.True(method.Visible And position.Visible)
            ' The first item is blank; the last is the row inserted above, which has the highest
            ' id.
            Assert.Equal("|" & names(sLang)(2), method.Items(0) & "|" & method.Items(method.Items.Count - 1))
            Assert.Equal("|" & names(sLang)(3), position.Items(0) & "|" & position.Items(position.Items.Count - 1))
            ' One item per method row, plus the blank.
            Assert.Equal(acup.RefreshAcupMethod.Rows.Count + 1, method.Items.Count)
        Next
    End Sub

End Class
