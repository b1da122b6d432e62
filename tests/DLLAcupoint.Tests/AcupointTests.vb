''' <summary>
''' The acupoint jobs that work on views and pictures the caller hands in.
''' </summary>
Public Class AcupointTests

    ''' <summary>
    ''' A table with the named columns, each typed as the first row's value (else String).
    ''' </summary>
    Private Shared Function Table(ByVal sColumns As String, ByVal ParamArray rows()() As Object) As DataTable
        Dim dt As New DataTable
        ' A column gets the type of the first row's value at its place, or String past the end of
        ' that row; the detail table below gets three String values and six String names this way.
        Dim sNames() As String = sColumns.Split(","c)
        For i As Integer = 0 To sNames.Length - 1
            dt.Columns.Add(sNames(i), If(i < rows(0).Length, rows(0)(i).GetType, GetType(String)))
        Next
        For Each row As Object() In rows
            ' A row shorter than the column list leaves the rest null.
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub RefreshAcupMainFilterKeepsTheAcupointsOfTheLabel()
        Dim acupoints As DataTable = Table("acupMain_id,acupGrp_id,acupMain_pinyin,acupMain_stk_no", {"LU1", "LU", "Zhongfu", 8}, {"LU5", "LU", "Chize", 2}, {"LI4", "LI", "Hegu", 2}, {"X1", "", "Zu", 30})
        Dim kept = Function(sLang As String, sKey As String, sFreqType As String, sLabel As String)
                       ' Only the filter text is taken from the library; it is tried on the local
                       ' table.
                       Dim sFilter As String = New DLL_Acupoint.clsAcupoint(sLang, 1).RefreshAcupMain(sKey, sFreqType, New Label With {.Name = sLabel})
                       ' Sorted by acupMain_id, so the expected lists are in id order.
                       Return String.Join(" ", New DataView(acupoints, sFilter, "acupMain_id", DataViewRowState.CurrentRows).Cast(Of DataRowView).Select(Function(r) r("acupMain_id")))
                   End Function

        Assert.Equal("LU5", kept("tc", "LU", "acupMain_pinyin", "lblAAcup"))
        Assert.Equal("LU1", kept("sc", "LU", "acupMain_stk_no", "lblCAcup"))
        Assert.Equal("LU1 LU5", kept("en", "LU", "acupMain_stk_no", "lblDAcup"))
        ' The same key and label that keep LU1 in sc keep nothing in en.
        Assert.Equal("", kept("en", "LU", "acupMain_stk_no", "lblCAcup"))
        ' An empty key matches the acupoint whose group is empty.
        Assert.Equal("X1", kept("tc", "", "acupMain_pinyin", "lblAAcup"))
    End Sub

    <Fact>
    Public Sub UpdateAcupListFillsTheNamesOnlyWithBothLookups()
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)
        Dim dvList As DataView = Table("acup_id", {"1"}).DefaultView
        Dim dvDtl As DataView = Table("acup_id,acupDtl_grp_id,acupDtl_main_id,acupDtl_grp_tc,acupDtl_grp_sc,acupDtl_grp_en,acupDtl_main_tc,acupDtl_main_sc,acupDtl_main_en", {"1", "LU", "LU1"}).DefaultView
        ' The lookup views as the form gets them, with rows the test adds.
        Dim dvGroups As DataView = acup.RefreshAcupoint("1").DataView
        ' Values are given in the column order of the refreshed group table: id, then tc, sc, en
        ' names.
        dvGroups.Table.Rows.Add("LU", "肺經", "肺经", "Lung")
        Dim dvAcupoints As DataView = acup.RefreshAcupoint("", "1").DataView
        dvAcupoints.Table.Rows.Add("LU1", "LU", "中府", "中府", "Zhongfu")
        ' The six name columns, from index 3 on, with nulls shown as "".
        Dim names = Function() String.Join("/", dvDtl(0).Row.ItemArray.Skip(3))

        acup.UpdateAcupList(dvList, dvDtl, dvGroups)
        ' With only the group lookup, no name is filled.
        Assert.Equal("/////", names())

        acup.UpdateAcupList(dvList, dvDtl, dvGroups, dvAcupoints)
        Assert.Equal("肺經/肺经/Lung/中府/中府/Zhongfu", names())
    End Sub

    <Fact>
    Public Sub AspImageWritesAScaledJpegOrOnlyLogsAnUnreadableSource()
        Dim acup As New DLL_Acupoint.clsAcupoint("tc", 1)
        ' A new folder for each run, so earlier output cannot pass the checks.
        Dim sFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        Dim sSource As String = IO.Path.Combine(sFolder, "chart.png")
        Using picture As New Bitmap(800, 600)
            picture.Save(sSource, Imaging.ImageFormat.Png)
        End Using

        ' 800 by 600 in a 200 by 200 box is scaled by 0.25 to 200 by 150, keeping the ratio.
        acup.ASP_IMAGE(sSource, IO.Path.Combine(sFolder, "small.jpg"), 200, 200)
        Using small As Image = Image.FromFile(IO.Path.Combine(sFolder, "small.jpg"))
            Assert.Equal(New Size(200, 150), small.Size)
            ' The written file must be a JPEG, checked by its format id.
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, small.RawFormat.Guid)
        End Using

        acup.ASP_IMAGE(IO.Path.Combine(sFolder, "missing.png"), IO.Path.Combine(sFolder, "none.jpg"), 200, 200)
        ' An unreadable source writes no output file.
        Assert.False(IO.File.Exists(IO.Path.Combine(sFolder, "none.jpg")))
        ' The log entry names the source path.
        Assert.Contains(IO.Path.Combine(sFolder, "missing.png"), IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "error.log")))
    End Sub

End Class
