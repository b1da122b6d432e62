''' <summary>
''' Builds the statements of the acupoint part that DLL_Connection.clsDB runs, with values as
''' parameters.
''' </summary>
Public Class clsSQL

    ''' <summary>
    ''' The three language suffixes, in the order that FindMethod tries them and that the method
    ''' parameters are overwritten: tc first, then sc, then en.
    ''' </summary>
    Private ReadOnly Languages() As String = {"tc", "sc", "en"}

    Public Function frmConsultation_GetAcupList(ByVal psConsultNo As String) As MySqlCommand
        ' Each header row of one consultation, with the consultation number bound as @consult_no
        ' rather than joined into the text.
        Return ForConsult("SELECT acup_id, consult_no, pat_no, reg_no, staff_name, cmp_code, create_by, create_dt FROM consult_acupoint WHERE consult_no = @consult_no ORDER BY acup_id", psConsultNo)
    End Function

    ''' <summary>
    ''' The detail rows with the columns that clsAcupoint.AddAcupDetailColumns binds, in its order.
    ''' </summary>
    Public Function frmConsultation_GetAcupDetail(ByVal psConsultNo As String) As MySqlCommand
        ' The rows come grouped by header and, within a header, in their saved acupDtl_order.
        Return ForConsult("SELECT acup_id, acupDtl_id, acupDtl_grp_tc, acupDtl_grp_sc, acupDtl_grp_en, acupDtl_main_tc, acupDtl_main_sc, acupDtl_main_en, acupDtl_grp_id, acupDtl_main_id, acupDtl_order, acupDtl_method_tc, acupDtl_method_sc, acupDtl_method_en, acupDtl_position FROM consult_acupoint_dtl WHERE consult_no = @consult_no ORDER BY acup_id, acupDtl_order", psConsultNo)
    End Function

    Public Function frmConsultation_DeleteAcupointDetail(ByVal psConsultNo As String) As MySqlCommand
        ' Removes every detail row of the consultation, whatever its header.
        Return ForConsult("DELETE FROM consult_acupoint_dtl WHERE consult_no = @consult_no", psConsultNo)
    End Function

    Public Function frmConsultation_DeleteAcupoint(ByVal psConsultNo As String) As MySqlCommand
        ' Removes every header row of the consultation.
        Return ForConsult("DELETE FROM consult_acupoint WHERE consult_no = @consult_no", psConsultNo)
    End Function

    ''' <summary>
    ''' Inserts header row piRow of pdvAcupoint.
    ''' </summary>
    Public Function frmConsultation_InsertAcupoint(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvAcupoint As DataView, ByVal piRow As Integer, ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As MySqlCommand
        ' Only acup_id is taken from the row; the rest comes from the consultation arguments.
        ' piRow indexes the view, so it counts rows in the view's sort and filter order, not the
        ' table's.
        Return Insert("consult_acupoint", psConsultNo, psPatNo, psRegNo, psStaffName, psCMPCode, psCreateBy, pdtCreateDt, pdvAcupoint.Item(piRow), "acup_id")
    End Function

    ''' <summary>
    ''' Inserts detail row piRow of pdvAcupointDtl. The grid's method dropdown sets only the
    ''' current language's method name, so all three are taken from the pdvMethod row that has it.
    ''' </summary>
    Public Function frmConsultation_InsertAcupointDtl(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvAcupointDtl As DataView, ByVal piRow As Integer, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByVal pdvMethod As DataView) As MySqlCommand
        ' At first the three method parameters hold the row's own method names, some of which may
        ' be empty.
        Dim cmd As MySqlCommand = Insert("consult_acupoint_dtl", psConsultNo, psPatNo, psRegNo, psStaffName, psCMPCode, psCreateBy, pdtCreateDt, pdvAcupointDtl.Item(piRow),
            "acup_id", "acupDtl_id", "acupDtl_grp_id", "acupDtl_grp_tc", "acupDtl_grp_sc", "acupDtl_grp_en", "acupDtl_main_id", "acupDtl_main_tc", "acupDtl_main_sc", "acupDtl_main_en",
            "acupDtl_order", "acupDtl_method_tc", "acupDtl_method_sc", "acupDtl_method_en", "acupDtl_position")
        ' The underlying DataRow is passed, not the view row, because FindMethod needs the row's
        ' Original version.
        Dim method As DataRowView = FindMethod(pdvAcupointDtl.Item(piRow).Row, pdvMethod)
        ' When no method row matches, the row's own method names are inserted as they stand.
        If method IsNot Nothing Then
            For Each sLang As String In Languages
                ' Each parameter is replaced by name, for example @acupDtl_method_en from
                ' acupMethod_name_en. A row where only "针A" was picked in sc is therefore saved
                ' with the tc and en names of that method row too.
                cmd.Parameters("@acupDtl_method_" & sLang).Value = method("acupMethod_name_" & sLang)
            Next
        End If
        Return cmd
    End Function

    Public Function RefreshAcupMethod(ByVal psWhere As String) As MySqlCommand
        ' An empty psWhere gives no WHERE clause. Any other text is placed as it stands, e.g.
        ' "acupMethod_name_en = 'Moxa'" gives "SELECT * FROM acupoint_method WHERE
        ' acupMethod_name_en = 'Moxa' ORDER BY acupMethod_id".
        Return New MySqlCommand("SELECT * FROM acupoint_method" & IIf(psWhere = "", "", " WHERE " & psWhere) & " ORDER BY acupMethod_id")
    End Function

    Public Function RefreshAcupPosition(ByVal psWhere As String) As MySqlCommand
        ' Built the same way as RefreshAcupMethod, over the positions.
        Return New MySqlCommand("SELECT * FROM acupoint_position" & IIf(psWhere = "", "", " WHERE " & psWhere) & " ORDER BY acupPos_id")
    End Function

    Public Function frmConsultation_GetAcupGroup() As MySqlCommand
        ' Every group, in id order; no filter and no parameters.
        Return New MySqlCommand("SELECT * FROM acupoint_group ORDER BY acupGrp_id")
    End Function

    Public Function frmConsultation_GetAcupMain() As MySqlCommand
        ' Sorted by group first, so the acupoints of one group are adjacent.
        Return New MySqlCommand("SELECT * FROM acupoint_main ORDER BY acupGrp_id, acupMain_id")
    End Function

    Public Function frmConsultation_GetAcupFlash() As MySqlCommand
        ' Every chart, in id order.
        Return New MySqlCommand("SELECT * FROM acupoint_flash ORDER BY acupFlash_id")
    End Function

    Public Function frmConsultation_GetAcupFlashDtl() As MySqlCommand
        ' Every chart spot, grouped by chart.
        Return New MySqlCommand("SELECT * FROM acupoint_flash_dtl ORDER BY acupFlash_id, acupFlashDtl_id")
    End Function

    ''' <summary>
    ''' The pdvMethod row that has one of row's method names. A name set since the row was read,
    ''' or in a new row, decides; else the first match.
    ''' </summary>
    Private Function FindMethod(ByVal row As DataRow, ByVal pdvMethod As DataView) As DataRowView
        ' Holds the first match found, returned only if no language yields a changed name.
        FindMethod = Nothing
        For Each sLang As String In Languages
            ' A null name becomes "" here, and the test below skips empty names.
            Dim sName As String = row("acupDtl_method_" & sLang).ToString
            For Each method As DataRowView In pdvMethod
                If sName <> "" And method("acupMethod_name_" & sLang).ToString = sName Then
                    ' A row without an Original version is new, so any name in it decides at once.
                    ' For example, in a row read with tc "針A" where sc is then set to "针B": the tc
                    ' pass only stores the "針A" method as fallback, and the sc pass returns the
                    ' "针B" method.
                    If Not row.HasVersion(DataRowVersion.Original) OrElse row("acupDtl_method_" & sLang, DataRowVersion.Original).ToString <> sName Then Return method
                    ' Only the first unchanged match is kept, so tc beats sc beats en among
                    ' unchanged names.
                    If FindMethod Is Nothing Then FindMethod = method
                End If
            Next
        Next
    End Function

    Private Function ForConsult(ByVal psSQL As String, ByVal psConsultNo As String) As MySqlCommand
        Dim cmd As New MySqlCommand(psSQL)
        ' Every query built here binds the consultation number under the one name @consult_no.
        cmd.Parameters.AddWithValue("@consult_no", psConsultNo)
        Return cmd
    End Function

    ''' <summary>
    ''' An insert into psTable of the consultation's fields and the named columns of pRow.
    ''' </summary>
    Private Function Insert(ByVal psTable As String, ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByVal pRow As DataRowView, ByVal ParamArray psColumns() As String) As MySqlCommand
        Dim cmd As New MySqlCommand
        ' The seven consultation fields are always added first, in this order, before the columns
        ' taken from pRow.
        cmd.Parameters.AddWithValue("@consult_no", psConsultNo)
        cmd.Parameters.AddWithValue("@pat_no", psPatNo)
        cmd.Parameters.AddWithValue("@reg_no", psRegNo)
        cmd.Parameters.AddWithValue("@staff_name", psStaffName)
        cmd.Parameters.AddWithValue("@cmp_code", psCMPCode)
        cmd.Parameters.AddWithValue("@create_by", psCreateBy)
        cmd.Parameters.AddWithValue("@create_dt", pdtCreateDt)
        For Each sColumn As String In psColumns
            ' The value is taken from the row as it is, so a null column is inserted as null.
            cmd.Parameters.AddWithValue("@" & sColumn, pRow(sColumn))
        Next
        Dim sNames As New List(Of String)
        ' The column list is read back from the parameters, so names and values always stay in the
        ' same order.
        For Each p As MySqlParameter In cmd.Parameters
            sNames.Add(p.ParameterName.Substring(1))
        Next
        ' For the header this gives "INSERT INTO consult_acupoint (consult_no, pat_no, reg_no,
        ' staff_name, cmp_code, create_by, create_dt, acup_id) VALUES (@consult_no, @pat_no,
        ' @reg_no, @staff_name, @cmp_code, @create_by, @create_dt, @acup_id)".
        cmd.CommandText = "INSERT INTO " & psTable & " (" & String.Join(", ", sNames) & ") VALUES (@" & String.Join(", @", sNames) & ")"
        Return cmd
    End Function

End Class
