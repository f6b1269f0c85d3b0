' Exports financial data from Oracle account-set schemas into export files, on top of the shared
' P8 form base. OnLoadTree lists the schemas as tree nodes. Selecting a node points the shared
' client at that schema and fills the year and period choices. OnTranProc runs a batch for each
' checked node. OnMyTranProc writes the definition file and then the enabled data files in a fixed
' order. Every query builder depends on sDBName and m_sConn having been set by the node-selection
' or transfer loop first, because fn_TBName prefixes each table with sDBName.
Imports CommLib
Imports SysProg
Imports p8Form

Public Class frmYYCWOra
    Inherits p8Form.frmP8Form

    Dim mFormInfo As New p8Form.clsForm
    Dim vAcct As DataRow
    Dim m_sFile As String
    Dim pAvi As clsProgress
    ''' <summary>
    ''' Year and period bounds start from the shared globals when the form is built and are read
    ''' again at the start of every OnMyTranProc run, so each batch uses the choices current at that
    ''' moment.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree, and used by the schema lookup and by fn_Check's
    ''' separate client.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim m_sConn As String
    ''' <summary>
    ''' Reset to 0 on every OnMyTranProc run. It is then passed as the count argument to the
    ''' account, opening-balance and voucher exports, while the other exports pass 1.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Schema name of the selected or currently processed account set. fn_TBName prefixes every
    ''' table with it, so it must be set before any SQL is built.
    ''' </summary>
    Dim sDBName As String

    ''' <summary>
    ''' The base start is called twice: first with Nothing, then again after mFormInfo is set to
    ''' Oracle database collection with only the financial export info enabled.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search results are produced for this source; the list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrDeal
        Dim arr As New ArrayList
        Return arr
ErrDeal:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrDeal
        Return False
ErrDeal:
    End Function
    ''' <summary>
    ''' Whatever list the caller passes in is ignored. The base routine receives a single-item list
    ''' holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim sExportFile As New ArrayList
        sExportFile.Add(m_sFile)
        MyBase.OnTranTableProc(sExportFile, v)
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        Dim i As Integer
        Dim vProStep As clsProStep

        ' A failed input check leaves the function before any progress window is created.
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        vProStep = New clsProStep(Me)
        ' The progress bar's step total comes from clsProStep, and each export step below advances
        ' it with xAddStep.
        pAvi.xSetProgressStep(vProStep.OnGetSetp())
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                ' Column 0 of the node's Tag row holds the schema name, and it is formatted as a
                ' string into sDBName.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sDBName = clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, , 0)
                ' bolConWithServer selects the server-name form of the connection string;
                ' otherwise the IP, instance and port fields are used. The same choice appears
                ' wherever a connection string is built in this form.
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn

                ' Here the company name is the text after the first "|", as in OnLoadTreeItem, or
                ' the whole node text if there is none.
                If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes(i).Text)
                End If

                Call OnTranBatch()
            End If
        Next
        ' Runs once, after all checked nodes have been processed.
        Call OnTranBatchOK()
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrDeal
        Dim SQL As String
        Dim dt As New DataTable
        TVItems.Nodes.Clear()
        m_DataBaseType = mFormInfo.eDataBaseType
        dt = Nothing
        ' Both branches give the same result, because OnLoadAcct only returns OnLoadAcctMore.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcct()
        Else
            dt = OnLoadAcctMore()
        End If
        Call MyBase.OnLoadTree(dt)
        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrDeal:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrDeal
        Dim dt As DataTable = Nothing
        Return OnLoadAcctMore()
ErrDeal:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dt
    End Function

    ''' <summary>
    ''' Connects with an empty database name so that xSQL_FindDB can search across schemas for the
    ''' table that the voucher export reads. The first DataTable in the returned list becomes the
    ''' tree's data.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrDeal
        Dim arr As New ArrayList
        Dim dt As New DataTable
        Dim uid As String = ""
        Dim w As Boolean
        Dim vIndex As Integer
        Dim vAcct As DataTable

        ' Pre-assigning the empty table means that the early Exit Function paths, and the
        ' fall-through after ErrDeal, hand back an empty DataTable rather than Nothing.
        OnLoadAcctMore = dt
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        arr = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "cwjbpz1")
        ' No matching schema shows an error message and leaves the tree empty.
        If CType(arr.Item(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        dt = CType(arr.Item(0), DataTable)
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            Exit Function
        End If
        Return dt
ErrDeal:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Selecting a node makes its schema current. The base routine runs before the refresh to reset
    ''' state and again afterwards. In between, the connection is rebuilt for that schema and the
    ''' year and period lists are reloaded from it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrDeal

        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        sDBName = clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, , 0)
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrDeal:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' The selectable year range runs from the earliest to the latest year found in the voucher
    ''' dates of the current schema.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrDeal
        MyBase.OnLoadYear(0, 0)

        Dim SQL As String
        Dim StartYear As Integer
        Dim EndYear As Integer
        Dim iCurYear As Double
        Dim myTable As New DataTable

        SQL = "select min(to_char(JZDATE,'yyyy'))"
        SQL = SQL & " ,max(to_char(JZDATE,'yyyy'))"
        SQL = SQL & " from " & fn_TBName("cwjbpz1")
        SQL = SQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = SQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        myTable = mFormInfo.MyP8Client.GetDataTable
        ' An empty result shows a warning, but a range is still loaded through the fallbacks
        ' below.
        If myTable Is Nothing OrElse myTable.Rows.Count = 0 Then
            MsgBox("会计年度缺失", MsgBoxStyle.Critical, "")
        Else
            StartYear = clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(0), clsComm.iDataFormat.iInteger, , 0)
            EndYear = clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(1), clsComm.iDataFormat.iInteger, , 0)
        End If

        ' Missing or zero bounds fall back independently. With current year Y and no dates, the
        ' range becomes Y-20 to Y+5. If only the end is zero, only the end becomes Y+5.
        If StartYear <= 0 Then StartYear = Year(Today) - 20
        If EndYear <= 0 Then EndYear = Year(Today) + 5

        MyBase.OnLoadYear(StartYear, EndYear)
        Exit Function
ErrDeal:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Periods are always months 1 through 12, whatever the source data holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrDeal
        MyBase.OnLoadPeriod(Nothing)

        Dim arr As New ArrayList
        Dim i As Integer

        For i = 1 To 12
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrDeal:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim SQL As String
        SQL = ""
        OnTranPeriod = False

        ' Writes a 12-month period table for CurYear. A False result from the export or a stopped
        ' progress window returns False without advancing the progress step.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim SQL As String
        SQL = ""
        OnTranProjectType = False
        SQL = ""
        ' An empty SQL string is passed, so whatever this file contains comes from xExport_ToFile
        ' itself rather than from a query here.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQL, _
            pAvi, False, 1, "") Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim SQL As String
        SQL = ""
        OnTranProject = False
        SQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, SQL, _
            pAvi, False, 1, "") Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim SQL As String
        SQL = ""
        OnTranAccount = False
        ' Account rows are code, name and the ZJZY column plus the constants 1 and 0, for CurYear
        ' only, ordered by code.
        SQL = "select KMNO,KMNAME,ZJZY,1,0 from " & fn_TBName("cwjbkm", "t") & " where YEAR=" & CurYear & " order by KMNO "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, SQL, _
           pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim SQL As String
        SQL = ""
        OnTranGLBal = False
        ' Two layouts. In per-month mode (OnIsZZGLBal), one export runs for each month in the
        ' selected range. Otherwise a single opening balance is exported for BegPeriod.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iMonth As Integer = BegPeriod To EndPeriod
                ' Month 1 takes its opening from NCSJS and its movements from JF1 and DF1. For
                ' example, month 4 reads YMYE3 as the opening and JF4 and DF4 as the debit and
                ' credit.
                If iMonth = 1 Then
                    SQL = ""
                    SQL = "select KMNO,"
                    SQL = SQL & iMonth & ","
                    SQL = SQL & " NCSJS,"
                    SQL = SQL & " 0,"
                    SQL = SQL & " JF1,"
                    SQL = SQL & " DF1,"
                    SQL = SQL & " 0,"
                    SQL = SQL & " 0"
                    SQL = SQL & " from " & fn_TBName("cwjzzwn", "t")
                    SQL = SQL & " where Year=" & CurYear & " order by 1"
                    ' Only the month-1 call passes False for the boolean argument; every later
                    ' month passes True. Inside the loop, only a False export result ends the
                    ' function; the stopped flag is not checked.
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, _
                        pAvi, False, 1, "") Then
                        Exit Function
                    End If
                Else
                    SQL = ""
                    SQL = "select KMNO,"
                    SQL = SQL & iMonth & ","
                    SQL = SQL & " YMYE" & iMonth - 1
                    SQL = SQL & " ,0"
                    SQL = SQL & " ,JF" & iMonth
                    SQL = SQL & " ,DF" & iMonth
                    SQL = SQL & " ,0"
                    SQL = SQL & " ,0"
                    SQL = SQL & " from " & fn_TBName("cwjzzwn", "t")
                    SQL = SQL & " where Year=" & CurYear & " order by 1"
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, _
                        pAvi, True, 1, "") Then
                        Exit Function
                    End If
                End If
            Next
            pAvi.xAddStep()

        Else
            ' The opening balance is the prior month's closing column, so with BegPeriod 4 the
            ' query reads YMYE3, and with BegPeriod 1 it reads NCSJS.
            If BegPeriod = 1 Then
                SQL = " select KMNO,NCSJS,0 from " & fn_TBName("cwjzzwn", "t") & " where Year=" & CurYear & " order by 1"
            Else
                SQL = " select KMNO,YMYE" & BegPeriod - 1 & ",0 from " & fn_TBName("cwjzzwn", "t") & " where Year=" & CurYear & " order by 1"
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, _
                pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            ElseIf pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim SQL As String
        Dim KMDM As String
        Dim KMMC As String
        SQL = ""
        ' The month is taken from JZDATE as text, and the record number PZXH is placed in the
        ' fifth column. The remaining positions are filled with empty strings and zeros.
        SQL = " select '',JZDATE,to_char(JZDATE,'mm'),'',PZXH,0,KMNO,ZYLR,JFS,DFS,0,0,'' "
        SQL = SQL & " from " & fn_TBName("cwjbpz1", "t")
        ' The year and months are compared as text. BegPeriod 3 and EndPeriod 6 become "03" and
        ' "06", so the zero padding is what keeps the text range correct.
        SQL = SQL & " where to_char(JZDATE,'yyyy')= " & CurYear & " and to_char(JZDATE,'mm') between " & Format(BegPeriod, "00") & " and " & Format(EndPeriod, "00")
        ' Orders by date, month and voucher number, then by JLH to keep the lines of one voucher
        ' in sequence.
        SQL = SQL & " order by 2,3,5,JLH"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SQL, _
            pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrDeal
        Dim blnAuxCheckDataType As String
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count passed is EndPeriod - BegPeriod + 1; for example, periods 3 to 6 give
        ' 4.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                           CurYear, BegPeriod, EndPeriod, ".", 0, 0, "", "") Then
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        ' A False result from one of these steps stops the later ones and skips OnExportOK. A
        ' raised error jumps to ErrDeal.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only if its file type is enabled in mArrExportFileType. The order
            ' matters because the steps share one progress bar and export path.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' Reached only when every enabled step has succeeded.
        Call mExportClass.OnExportOK()
        Return True
ErrDeal:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Return False
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' The enum value is converted with Val before the lookup, so the list is matched on the
        ' numeric value.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' For Oracle, the table is qualified with the current schema, and an alias is appended when
    ''' one is given. For example, schema S1 with "cwjbkm" and "t" gives "S1.cwjbkm t".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = sDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Reports whether a select of the given field from the given table runs with an empty error
    ''' text, using a new client on the current connection string. Empty arguments or a raised error
    ''' return False.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        On Error GoTo ErrHand
        Dim sSQL As String
        fn_Check = False
        Dim myP8Client As New P8Client(m_DataBaseType)
        If sField = "" Or sTables = "" Then Exit Function
        sSQL = "select " & sField & " from " & fn_TBName(sTables)
        myP8Client.ConnectionString = m_sConn
        myP8Client.CommandText = sSQL
        fn_Check = myP8Client.Exec = ""
        Exit Function
ErrHand:
    End Function
End Class
