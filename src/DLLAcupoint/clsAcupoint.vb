' Handles a consultation's acupuncture records: it builds the detail grid's columns in one of
' three languages, loads and saves header and detail rows through SQL text built by clsSQL, builds
' DataView filter strings for browsing acupoints, copies localized names into detail rows, and
' resizes images to JPEG. msLang is set by the constructor and picks the _tc, _sc or _en column
' suffix throughout. Each Refresh method replaces the shared db field and hands back that new
' instance. All save methods send their statements through one caller-supplied clsDB. Every
' exception is logged through EL and reported as False or simply dropped, so callers must check
' return values.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text


Public Class clsAcupoint

    Protected GV As New DLL_Others.clsOther
    Protected EL As New DLL_Error_Log.clsErrorLog
    Dim clsSQL As New DLL_SQL.clsSQL

    ''' <summary>
    ''' Shared result holder: every Refresh method below overwrites it with a new query object, so a
    ''' later Refresh call replaces it while the caller keeps the instance it was given.
    ''' </summary>
    Dim db As New DLL_Connection.clsDB

    Private encryptKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Dim cSelectForeColor As Color = Color.LightSalmon

    ''' <summary>
    ''' Language suffix used to build column names such as acupMethod_name_tc; "tc", "sc" and "en"
    ''' are the values the code below handles by name.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = 0

    ''' <summary>
    ''' Full method table loaded once in the constructor and passed to every detail insert, so its
    ''' rows reflect the table as it was when this instance was created.
    ''' </summary>
    Dim dvMethod As DataView
    Dim dvPosition As DataView

    ''' <summary>
    ''' Both lookup queries run here, so creating an instance costs two database reads before any
    ''' other call.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard

        dvMethod = New DLL_Connection.clsDB("Select * from acupoint_method").DataView
        dvPosition = New DLL_Connection.clsDB("Select * from acupoint_position").DataView

    End Sub

    ''' <summary>
    ''' Adds the same fifteen data columns for every language and changes only which language
    ''' variant carries the header, the 150 value and the True flags. Every language variant of
    ''' group, main and method is always added, so bound data finds each of its columns whatever
    ''' msLang is.
    ''' </summary>
    Public Sub AddAcupDetailColumns(ByVal pdgAcup_detail As DataGridView, Optional ByVal psDBType As String = "0")

        ' Both lists are built before the Select, so a missing language column in the method or
        ' position table raises here, before any grid column is added.
        Dim sMethodList() As String = GetMethodList()
        Dim sPositionList() As String = GetPositionList()

        ' Unknown language codes fall to Case Else, which repeats the "tc" layout.
        Select Case msLang
            Case "tc"
                GV.addColumn(pdgAcup_detail, "針灸編號", "acup_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "針灸內容編號", "acupDtl_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "經絡", "acupDtl_grp_tc", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "穴位", "acupDtl_main_tc", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "經絡ID", "acupDtl_grp_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "穴位ID", "acupDtl_main_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "次序", "acupDtl_order", 0, 0, False, False, 0, Nothing, 16, Nothing)
                ' psDBType is a String compared with the number 0, so VB converts it numerically;
                ' it must hold a numeric string. With the default "0" the method and position
                ' columns get 0 and False instead of 150 (or 60) and True.
                GV.addColumn(pdgAcup_detail, "方法", "acupDtl_method_tc", IIf(psDBType = 0, 0, 150), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sMethodList)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "位置", "acupDtl_position", IIf(psDBType = 0, 0, 60), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sPositionList)

            Case "sc"
                GV.addColumn(pdgAcup_detail, "针灸编号", "acup_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "针灸内容编号", "acupDtl_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "经络", "acupDtl_grp_sc", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_tc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "穴位", "acupDtl_main_sc", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_tc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "经络ID", "acupDtl_grp_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "穴位ID", "acupDtl_main_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "次序", "acupDtl_order", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "方法", "acupDtl_method_sc", IIf(psDBType = 0, 0, 150), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sMethodList)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_tc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "位置", "acupDtl_position", IIf(psDBType = 0, 0, 60), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sPositionList)
            Case "en"
                GV.addColumn(pdgAcup_detail, "Acup. ID", "acup_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "AcupDtl ID", "acupDtl_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Meridian", "acupDtl_grp_en", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_tc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Acupoint", "acupDtl_main_en", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_tc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Meridian ID", "acupDtl_grp_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Acupoint ID", "acupDtl_main_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Order", "acupDtl_order", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Method", "acupDtl_method_en", IIf(psDBType = 0, 0, 150), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sMethodList)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_tc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "Position", "acupDtl_position", IIf(psDBType = 0, 0, 60), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sPositionList)

            ' Same layout as the "tc" branch.
            Case Else
                GV.addColumn(pdgAcup_detail, "針灸編號", "acup_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "針灸內容編號", "acupDtl_id", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "經絡", "acupDtl_grp_tc", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_grp_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "穴位", "acupDtl_main_tc", 150, 0, True, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_main_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "經絡ID", "acupDtl_grp_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "穴位ID", "acupDtl_main_id", 0, 0, False, True, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "次序", "acupDtl_order", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "方法", "acupDtl_method_tc", IIf(psDBType = 0, 0, 150), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sMethodList)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_sc", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "", "acupDtl_method_en", 0, 0, False, False, 0, Nothing, 16, Nothing)
                GV.addColumn(pdgAcup_detail, "位置", "acupDtl_position", IIf(psDBType = 0, 0, 60), 3, IIf(psDBType = 0, False, True), False, 0, Nothing, 16, sPositionList)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the method names in the current language with a blank first entry. For example,
    ''' three method rows give a four-element array: "", then the three names in table order.
    ''' </summary>
    Private Function GetMethodList() As String()
        ' The table is copied so the blank row inserted below never reaches the DataTable held by
        ' the query object.
        Dim dtMethod As DataTable = RefreshAcupMethod("").Copy
        Dim newRow As DataRow = dtMethod.NewRow()
        newRow("acupMethod_name_tc") = ""
        newRow("acupMethod_name_sc") = ""
        newRow("acupMethod_name_en") = ""
        ' InsertAt(0) puts the blank entry first. The array below is sized after the insert, so it
        ' has one slot per method plus one.
        dtMethod.Rows.InsertAt(newRow, 0)
        Dim sMethodList(dtMethod.Rows.Count - 1) As String
        For iLoop As Integer = 0 To dtMethod.Rows.Count - 1
            ' Reading the column built from msLang requires msLang to be one of the suffixes set
            ' on newRow above (tc, sc or en); any other value names a column the table lacks.
            sMethodList(iLoop) = dtMethod.Rows(iLoop)("acupMethod_name_" & msLang)
        Next
        Return sMethodList
    End Function

    ''' <summary>
    ''' Same construction as GetMethodList, over the position table: blank entry first, then each
    ''' position name in the current language.
    ''' </summary>
    Private Function GetPositionList() As String()
        Dim dtPosition As DataTable = RefreshAcupPosition.Copy
        Dim newRow As DataRow = dtPosition.NewRow()
        newRow("acupPos_name_tc") = ""
        newRow("acupPos_name_sc") = ""
        newRow("acupPos_name_en") = ""
        dtPosition.Rows.InsertAt(newRow, 0)
        Dim sPositionList(dtPosition.Rows.Count - 1) As String
        For iLoop As Integer = 0 To dtPosition.Rows.Count - 1
            sPositionList(iLoop) = dtPosition.Rows(iLoop)("acupPos_name_" & msLang)
        Next
        Return sPositionList
    End Function


    ''' <summary>
    ''' Loads the consultation's acupuncture header rows; the result also becomes the shared db
    ''' field.
    ''' </summary>
    Public Function RefreshPatAcupList(ByVal sConsultNo As String) As DLL_Connection.clsDB
        db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetAcupList(sConsultNo))
        Return db
    End Function

    ''' <summary>
    ''' Loads the consultation's acupuncture detail rows; the result also becomes the shared db
    ''' field.
    ''' </summary>
    Public Function RefreshPatAcupDtl(ByVal sConsultNo As String) As DLL_Connection.clsDB
        db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetAcupDetail(sConsultNo))
        Return db
    End Function

    ''' <summary>
    ''' Deletes a consultation's acupuncture data in two statements on dbSave. It returns True only
    ''' when both succeed. If either returns False, the function keeps its default value of False.
    ''' </summary>
    Public Function DeleteAcupoint(ByVal sConsultNo As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Details are deleted first. If this call fails, the header delete is never attempted,
            ' so this method never removes headers while their details remain.
            If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteAcupointDetail(sConsultNo), True, "", "tcma") Then
                If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteAcupoint(sConsultNo), True, "", "tcma") Then
                    DeleteAcupoint = True
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            DeleteAcupoint = False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every header row in pdvAcupoint, whether or not it has details, and then every
    ''' detail row in pdvAcupointDtl. It stops and returns False at the first failed insert; rows
    ''' already sent through dbSave are not undone here.
    ''' </summary>
    Public Function Full_SaveAcupoint(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvAcupoint As DataView, ByVal pdvAcupointDtl As DataView, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByRef dbSave As DLL_Connection.clsDB) As Boolean
        Try
            pdvAcupoint.RowFilter = ""
            Dim i As Integer
            ' The row index i and the whole view are passed to clsSQL, which builds the insert for
            ' that row. Any filter still on pdvAcupoint would change which row index i points to,
            ' which is why the filter is cleared first.
            For i = 0 To pdvAcupoint.Count - 1
                pdvAcupointDtl.RowFilter = "acup_id = '" & pdvAcupoint.Item(i)("acup_id") & "'"
                If Not dbSave.bExNonQuery(clsSQL.frmConsultation_InsertAcupoint(psConsultNo, psPatNo, psRegNo, psStaffName, psCMPCode, pdvAcupoint, i, psCreateBy, pdtCreateDt), True, "", "tcma") Then
                    Return False
                End If
            Next

            ' Clearing the filter set inside the header loop makes every detail row count, not
            ' just those of the last header.
            pdvAcupointDtl.RowFilter = ""
            For i = 0 To pdvAcupointDtl.Count - 1
                If Not dbSave.bExNonQuery(clsSQL.frmConsultation_InsertAcupointDtl(psConsultNo, psPatNo, psRegNo, psStaffName, psCMPCode, pdvAcupointDtl, i, psCreateBy, pdtCreateDt, dvMethod), True, "", "tcma") Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Header-only counterpart of Full_SaveAcupoint that skips headers without details. For
    ''' example, a header whose acup_id matches no detail row is not inserted. It leaves
    ''' pdvAcupointDtl filtered on the last header's acup_id.
    ''' </summary>
    Public Function SaveAcupoint(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvAcupoint As DataView, ByVal pdvAcupointDtl As DataView, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByRef dbSave As DLL_Connection.clsDB) As Boolean
        Try
            pdvAcupoint.RowFilter = ""
            Dim i As Integer
            For i = 0 To pdvAcupoint.Count - 1
                ' acup_id is quoted into the filter expression, so an id containing a single quote
                ' would not form a valid filter.
                pdvAcupointDtl.RowFilter = "acup_id = '" & pdvAcupoint.Item(i)("acup_id") & "'"
                If pdvAcupointDtl.Count > 0 Then
                    If Not dbSave.bExNonQuery(clsSQL.frmConsultation_InsertAcupoint(psConsultNo, psPatNo, psRegNo, psStaffName, psCMPCode, pdvAcupoint, i, psCreateBy, pdtCreateDt), True, "", "tcma") Then
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Detail-only counterpart of Full_SaveAcupoint's second loop. Each insert also receives
    ''' dvMethod, the method table loaded in the constructor.
    ''' </summary>
    Public Function SaveAcupointDtl(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvAcupointDtl As DataView, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByRef dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Clearing the filter here undoes the one SaveAcupoint leaves behind, so every detail
            ' row is inserted whichever method ran before.
            pdvAcupointDtl.RowFilter = ""
            For i As Integer = 0 To pdvAcupointDtl.Count - 1
                If Not dbSave.bExNonQuery(clsSQL.frmConsultation_InsertAcupointDtl(psConsultNo, psPatNo, psRegNo, psStaffName, psCMPCode, pdvAcupointDtl, i, psCreateBy, pdtCreateDt, dvMethod), True, "", "tcma") Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds a DataView RowFilter string rather than SQL: "*" is the wildcard. The result always
    ''' starts with the group condition. The name of ctrlName picks a band of three letters, or of
    ''' stock numbers, added with AND. Example: key "G1", sFreqType "acupMain_pinyin", control
    ''' lblBAcup gives " acupGrp_id = 'G1'  AND  (acupMain_pinyin like 'D*' or acupMain_pinyin like
    ''' 'E*' or acupMain_pinyin like 'F*' )".
    ''' </summary>
    Public Function RefreshAcupMain(ByVal iAcupKey As String, ByVal sFreqType As String, Optional ByVal ctrlName As Control = Nothing) As String
        RefreshAcupMain = ""

        ' A blank or all-space key adds no band, so the result is only the group condition with
        ' that key as given, for example " acupGrp_id = '  ' " for two spaces.
        If iAcupKey.Trim.Length > 0 Then

            ' Without a control the result is the group condition alone.
            If Not ctrlName Is Nothing Then
                RefreshAcupMain = RefreshAcupMain & " AND "

                ' This English stock case must be tested before the general acupMain_stk_no branch
                ' below. Otherwise English would get numeric stock bands instead of bands on the
                ' first letter of acupMain_id.
                If sFreqType = "acupMain_stk_no" And msLang = "en" Then
                    Select Case ctrlName.Name
                        Case "lblAllAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like '*')"
                        Case "lblAAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'A*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'B*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'C*' )"
                        Case "lblBAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'D*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'E*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'F*' )"
                        Case "lblCAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'G*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'H*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'I*' )"
                        Case "lblDAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'J*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'K*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'L*' )"
                        Case "lblEAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'M*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'N*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'O*' )"
                        Case "lblFAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'P*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'Q*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'R*' )"
                        Case "lblGAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'S*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'T*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'U*' )"
                        Case "lblHAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'V*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'W*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'X*' )"
                        Case "lblMoreAcup"
                            RefreshAcupMain = RefreshAcupMain & " ( acupMain_id like 'Y*' or "
                            RefreshAcupMain = RefreshAcupMain & "acupMain_id like 'Z*' )"
                    End Select
                ElseIf sFreqType = "acupMain_pinyin" Or sFreqType = "acupGrp_id" Then
                    ' Here sFreqType itself names the column that is matched on its first letter.
                    ' lblAllAcup matches any value and lblMoreAcup covers only Y and Z.
                    Select Case ctrlName.Name
                        Case "lblAllAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like '*')"
                        Case "lblAAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'A*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'B*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'C*' )"
                        Case "lblBAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'D*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'E*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'F*' )"
                        Case "lblCAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'G*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'H*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'I*' )"
                        Case "lblDAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'J*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'K*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'L*' )"
                        Case "lblEAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'M*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'N*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'O*' )"
                        Case "lblFAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'P*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'Q*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'R*' )"
                        Case "lblGAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'S*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'T*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'U*' )"
                        Case "lblHAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'V*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'W*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'X*' )"
                        Case "lblMoreAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " like 'Y*' or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " like 'Z*' )"
                    End Select
                ElseIf sFreqType = "acupMain_stk_no" Then
                    ' Stock bands are numeric: each label covers three consecutive values, so
                    ' lblDAcup gives 10, 11 or 12. lblAllAcup needs a value above 0 and
                    ' lblMoreAcup a value above 24, so a stock of 0 matches no label.
                    Select Case ctrlName.Name
                        Case "lblAllAcup"
                            RefreshAcupMain = RefreshAcupMain & "(" & sFreqType & " > 0 )"
                        Case "lblAAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 1 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 2 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 3 )"
                        Case "lblBAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 4 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 5 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 6 )"
                        Case "lblCAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 7 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 8 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 9 )"
                        Case "lblDAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 10 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 11 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 12 )"
                        Case "lblEAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 13 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 14 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 15 )"
                        Case "lblFAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 16 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 17 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 18 )"
                        Case "lblGAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 19 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 20 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 21 )"
                        Case "lblHAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " = 22 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 23 or "
                            RefreshAcupMain = RefreshAcupMain & sFreqType & " = 24 )"
                        Case "lblMoreAcup"
                            RefreshAcupMain = RefreshAcupMain & " (" & sFreqType & " > 24 )"
                    End Select
                End If


            End If
        End If

        ' The group condition is put in front last, so every band built above is joined to it
        ' through the leading " AND ".
        RefreshAcupMain = " acupGrp_id = '" & iAcupKey & "' " & RefreshAcupMain
    End Function

    ''' <summary>
    ''' Only whether an argument is non-empty matters, not its text. If both are given, the group
    ''' query wins. If both are empty, no query runs and the current db field is returned unchanged.
    ''' </summary>
    Public Function RefreshAcupoint(Optional ByVal dbAcupGrp As String = "", Optional ByVal dbAcupMain As String = "") As DLL_Connection.clsDB
        If dbAcupGrp <> "" Then
            db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetAcupGroup())
        ElseIf dbAcupMain <> "" Then
            db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetAcupMain())
        End If
        Return db
    End Function

    ''' <summary>
    ''' sWhere is handed to clsSQL unchanged; GetMethodList passes "" for the full table.
    ''' </summary>
    Public Function RefreshAcupMethod(Optional ByVal sWhere As String = "") As DataTable
        db = New DLL_Connection.clsDB(clsSQL.RefreshAcupMethod(sWhere))
        Return db.DataTable
    End Function

    ''' <summary>
    ''' Always asks clsSQL with an empty condition, so every position row is returned.
    ''' </summary>
    Public Function RefreshAcupPosition() As DataTable
        db = New DLL_Connection.clsDB(clsSQL.RefreshAcupPosition(""))
        Return db.DataTable
    End Function

    ''' <summary>
    ''' Each of these two loaders replaces the shared db field and returns the new instance.
    ''' </summary>
    Public Function RefreshAcupointFlash() As DLL_Connection.clsDB
        db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetAcupFlash())
        Return db
    End Function

    Public Function RefreshAcupointFlashDtl() As DLL_Connection.clsDB
        db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetAcupFlashDtl())
        Return db
    End Function

    ''' <summary>
    ''' The MemoryStream is left open because Image.FromStream needs its stream for the image's
    ''' whole life. The cast throws if the decoded image is not a Bitmap.
    ''' </summary>
    Public Function GetImageFromByteArray(ByVal bytes() As Byte) As Bitmap
        Return CType(Image.FromStream(New System.IO.MemoryStream(bytes)), Bitmap)
    End Function

    ''' <summary>
    ''' Loads durl, scales it to fit w by h, and writes the result to surl as JPEG. Any failure is
    ''' logged and swallowed, so the caller cannot tell whether surl was written.
    ''' </summary>
    Public Sub ASP_IMAGE(ByVal durl As String, ByVal surl As String, ByVal w As Integer, ByVal h As Integer)
        Dim myImage As System.Drawing.Image = Nothing
        Dim newImage As Bitmap = Nothing
        Dim gr As Graphics = Nothing
        Try

            Dim intOldWidth As Integer
            Dim intOldHeight As Integer

            'create an image object from the source file
            myImage = System.Drawing.Image.FromFile(durl)

            'get the height and width of the image
            intOldWidth = myImage.Width
            intOldHeight = myImage.Height

            ' The aspect-ratio step runs only when either side of the source reaches its target. A
            ' source smaller on both sides is drawn stretched to exactly w by h.
            If intOldWidth >= w Or intOldHeight >= h Then

                ' The source's orientation picks which target side is kept; a square source takes
                ' the portrait branch. Example: source 800×600 with w=200 gives h = 200*600/800 =
                ' 150. Fractions are rounded when assigned to the Integer, so 1000×333 with w=200
                ' gives 66.6, stored as 67.
                If intOldWidth > intOldHeight Then
                    'landscape
                    h = (w * intOldHeight) / intOldWidth
                Else
                    'portrait
                    w = (h * intOldWidth) / intOldHeight
                End If
            End If

            ' The new bitmap has exactly the computed size, and DrawImage below fills it from
            ' corner to corner.
            newImage = New System.Drawing.Bitmap(w, h)
            gr = Graphics.FromImage(newImage)

            gr.CompositingQuality = CompositingQuality.HighQuality
            gr.SmoothingMode = SmoothingMode.HighQuality

            gr.InterpolationMode = InterpolationMode.HighQualityBicubic

            gr.DrawImage(myImage, 0, 0, w, h)
            ' Disposing the source before Save releases the file lock Image.FromFile holds, so
            ' surl may name the same file as durl. The repeated Dispose in Finally has no further
            ' effect.
            myImage.Dispose()

            'Save the new image as a JPEG file.
            newImage.Save(surl, System.Drawing.Imaging.ImageFormat.Jpeg)
        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Released on failure too, so an early failure leaves the source file unlocked.
            If gr IsNot Nothing Then gr.Dispose()
            If newImage IsNot Nothing Then newImage.Dispose()
            If myImage IsNot Nothing Then myImage.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Copies group and main names in all three languages into detail rows by looking up
    ''' acupDtl_grp_id and acupDtl_main_id. Nothing happens unless both lookup views are given. Only
    ''' details whose acup_id matches a header in pdvAcupList are visited, and ids with no match
    ''' keep their existing names.
    ''' </summary>
    Public Sub UpdateAcupList(ByRef pdvAcupList As DataView, ByRef pdvAcupDtl As DataView, Optional ByVal pdvAcupGrp As DataView = Nothing, Optional ByVal pdvAcupMain As DataView = Nothing)
        Try
            If Not pdvAcupGrp Is Nothing And Not pdvAcupMain Is Nothing Then
                Dim dvAcupGrp As New DataView
                Dim dvAcupMain As New DataView
                ' Lookups run on private views over copies of the tables, so the filters set below
                ' never disturb the caller's views.
                dvAcupGrp.Table = pdvAcupGrp.Table.Copy
                dvAcupMain.Table = pdvAcupMain.Table.Copy

                ' Clearing the list filter makes every header count. pdvAcupDtl ends up filtered
                ' on the last header's acup_id.
                pdvAcupList.RowFilter = ""
                For i As Integer = 0 To pdvAcupList.Count - 1
                    ' The loop writes only name columns, never acup_id, so each row stays inside
                    ' this filter and index j keeps pointing at the same row during the inner
                    ' loop.
                    pdvAcupDtl.RowFilter = "acup_id = '" & pdvAcupList.Item(i)("acup_id") & "'"
                    For j As Integer = 0 To pdvAcupDtl.Count - 1

                        ' Only the first matching group row is used; ids are quoted, so a single
                        ' quote in an id breaks this filter.
                        dvAcupGrp.RowFilter = "acupGrp_id = '" & pdvAcupDtl.Item(j)("acupDtl_grp_id") & "'"
                        If dvAcupGrp.Count > 0 Then
                            pdvAcupDtl.Item(j)("acupDtl_grp_tc") = dvAcupGrp.Item(0)("acupGrp_name_tc").ToString
                            pdvAcupDtl.Item(j)("acupDtl_grp_sc") = dvAcupGrp.Item(0)("acupGrp_name_sc").ToString
                            pdvAcupDtl.Item(j)("acupDtl_grp_en") = dvAcupGrp.Item(0)("acupGrp_name_en").ToString
                        End If

                        dvAcupMain.RowFilter = "acupMain_id = '" & pdvAcupDtl.Item(j)("acupDtl_main_id") & "'"
                        If dvAcupMain.Count > 0 Then
                            pdvAcupDtl.Item(j)("acupDtl_main_tc") = dvAcupMain.Item(0)("acupMain_name_tc").ToString
                            pdvAcupDtl.Item(j)("acupDtl_main_sc") = dvAcupMain.Item(0)("acupMain_name_sc").ToString
                            pdvAcupDtl.Item(j)("acupDtl_main_en") = dvAcupMain.Item(0)("acupMain_name_en").ToString
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            ' Any failure, including a missing column, stops the update part way and is only
            ' logged; rows already updated keep their new names.
            EL.errLog(ex, "")
        End Try
    End Sub

End Class
