' Reads an Access .mdb accounting database chosen by the user and exports its periods, accounts,
' opening balances and vouchers through the shared export class. The file becomes a one-row
' account table carrying a connection string, which OnLoadTree turns into a tree node. Selecting
' the node loads that database's years and then its months. OnTranProc runs the checked nodes,
' pointing MyP8Client at each row's connection string. OnMyTranProc then writes the define file
' and each selected export type in a fixed order, sharing vAcct, CurYear/BegPeriod/EndPeriod,
' iMaxProjectCount and the progress object pAvi, which every export step uses and OnTranProc
' creates.
Imports sysProg
Imports commlib
Imports p8Form
Imports commlib.DBExpand


Partial Public Class frmYMkuaijiAcc
    Inherits frmP8Form
    Private mFormInfo As New clsForm

    Private m_sFile As String
    ''' <summary>
    ''' Account row for the selected or currently processed node; columns are read by index: 1 is
    ''' ZtName, 2 is DispName, 4 is ConnStr.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' Year and period range used to build every export query; reloaded from the global selection
    ''' at the start of each OnMyTranProc run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As commlib.DBExpand.eDataBaseType = Nothing
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String

    ''' <summary>
    ''' Passed to the project-type, account and voucher exports; reset to 0 before the project-type
    ''' step.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' The base is started once with Nothing and again with the configured mFormInfo, so the
    ''' settings below are applied only by the second call. Both the account and data pickers accept
    ''' bare file names matching the same .mdb pattern.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_Access}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "X*.mdb"
        mFormInfo.AcctFileCaption = "圆梦会计数据文件 (*.mdb)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "X*.mdb"
        mFormInfo.DataFileCaption = "圆梦会计数据文件 (*.mdb)"


        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No automatic search is offered, so a database is only loaded from a file the user picks.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Wraps OnLoadDataFile with an error handler. On an error it shows the message and falls out
    ''' of the function, so the caller receives Nothing and leaves the tree empty.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Return OnLoadDataFile(sFile)
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds a one-row table describing the .mdb file; the column order matters because callers
    ''' read the row by index (2 for the display name, 4 for the connection string).
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tblAcct As DataTable = Nothing
        Dim rowNew As DataRow
        Dim sPWD As String, sUID As String

        ' A missing file returns Nothing, and OnLoadTree leaves the tree empty.
        If (Not System.IO.File.Exists(sFile)) Then
            Exit Function
        End If
        tblAcct = New DataTable
        tblAcct.TableName = "AcctData"
        tblAcct.Columns.Add("ZtBh")
        tblAcct.Columns.Add("ZtName")
        tblAcct.Columns.Add("DispName")
        tblAcct.Columns.Add("Database")
        tblAcct.Columns.Add("ConnStr")

        If (System.IO.File.Exists(sFile)) Then

            rowNew = tblAcct.NewRow
            ' Number, name and display name all come from the file name without extension, e.g. a
            ' file named X01.mdb gives X01 in all three columns.
            rowNew("ZtBh") = clsComm.xGetFileNameWOExt(sFile)
            rowNew("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            rowNew("DispName") = clsComm.xGetFileNameWOExt(sFile)
            rowNew("Database") = sFile

            sUID = Nothing
            sPWD = Nothing
            ' Empty text boxes leave the user id as Nothing. An empty password is replaced by a
            ' fixed default before the connection string is built.
            If txtUID.Text <> "" Then
                sUID = txtUID.Text
            End If
            If txtPWD.Text <> "" Then
                sPWD = txtPWD.Text
            End If
            If sPWD = "" Then
                sPWD = "<database-password>"
            End If
            ' The connection string is built from the database type configured in OnP8Start, the
            ' file path and the credentials; every other argument is left empty.
            rowNew("ConnStr") = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile,
                                                   "", "", "", sUID, sPWD, "",
                                                   "", "")
            tblAcct.Rows.Add(rowNew)
        End If
        Return tblAcct
    End Function


    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer,
                                ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim sSql As String
        Dim tbl As DataTable = Nothing
        Dim iBegYear As Integer
        Dim iEndYear1 As Integer
        ' Returns one row whose column 0 is the latest year and column 1 the earliest.
        sSql = "select max(kjnf),min(kjnf) from account order by 1"
        mFormInfo.MyP8Client.ConnectionString = vAcct(4)
        mFormInfo.MyP8Client.CommandText = sSql
        tbl = mFormInfo.MyP8Client.GetDataTable
        iBegYear = CInt(tbl.Rows(0)(0))
        iEndYear1 = CInt(tbl.Rows(0)(1))
        ' The base receives the earliest year first, e.g. account years 2019 to 2021 give
        ' OnLoadYear(2019, 2021).
        MyBase.OnLoadYear(iEndYear1, iBegYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim tblPeriod As DataTable = Nothing
        Dim arrShow As New ArrayList
        Dim i As Integer

        ' Months are listed for mFormInfo.iBegYear only, and CurYear is set to that year here as
        ' well.
        CurYear = mFormInfo.iBegYear
        sSql = "select distinct kjyf from account "
        sSql = sSql & " where kjnf=" & CurYear
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = vAcct(4)
        mFormInfo.MyP8Client.CommandText = sSql
        tblPeriod = mFormInfo.MyP8Client.GetDataTable

        ' With no months for the year, a message is shown and the base still receives the empty
        ' list, so the period choice is cleared rather than left stale.
        If IsNothing(tblPeriod) OrElse tblPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo L1
        End If
        For i = 0 To tblPeriod.Rows.Count - 1
            arrShow.Add(tblPeriod.Rows(i)(0))
        Next

L1:
        MyBase.OnLoadPeriod(arrShow)
        Exit Function
' After a query error only the message is shown; the second base call is skipped.
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim tblAcct As DataTable = Nothing
        m_sFile = CStr(sFile)

        ' The loader is chosen by collect style; both end up building the same one-row table.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            tblAcct = OnLoadAcctFile(CStr(sFile))
        Else
            tblAcct = OnLoadDataFile(CStr(sFile))
        End If
        If IsNothing(tblAcct) Then Exit Sub

        Dim i As Integer
        For i = 0 To tblAcct.Rows.Count - 1
            ' Each node shows the DispName column and keeps its DataRow in Tag, which
            ' OnLoadTreeItem and OnTranProc read back.
            Dim aNode As TreeNode = TVItems.Nodes.Add(tblAcct.Rows(i)(2))
            aNode.Tag = tblAcct.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Nodes whose Tag is not a DataRow are ignored. Years are loaded before periods because the
    ''' period query takes its year from mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct(2)
        End If
    End Sub

    ''' <summary>
    ''' Stops before creating any progress object if input checks fail. Checked nodes run one after
    ''' another and share the same vAcct, client and progress bar, so each batch overwrites the
    ''' previous connection string. OnTranBatchOK runs once after the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi


        Dim pStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        Dim i As Integer
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' Company name comes from column 1 (ZtName) and the connection from column 4
                ' (ConnStr).
                sCompanyName = vAcct(1)
                mFormInfo.MyP8Client.ConnectionString = vAcct(4)
                OnTranBatch()
            End If
        Next

        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        ' The define file receives the number of periods as EndPeriod - BegPeriod + 1, e.g.
        ' periods 3 to 5 give 3.
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu,
                                           sExportPath, mFormInfo.eDataBaseType,
                                           iExportInfo, EndPeriod - BegPeriod + 1,
                                           CurYear, BegPeriod, EndPeriod, "",
                                           0, 0, "", "") Then Exit Function
        pAvi.xAddStep()


        ' Steps run only when the financial export is selected, each only when its file type is
        ' chosen. The first step returning False leaves the result False and skips OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function  '时间文件
            iMaxProjectCount = 0
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '项目分类
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Looks up the numeric value of the enum in the list of file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As commlib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Writes twelve monthly periods for CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath,
                                          clsComm.ePeriodType.iPeriodMonth,
                                          12, 0, CurYear,
                                          pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType,
                                           mFormInfo.MyP8Client, sSql,
                                           pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False


        OnTranProject = True
    End Function

    ''' <summary>
    ''' Columns are code, name, level, a balance direction of 1 when jhd is 1 and -1 otherwise, and
    ''' a constant 0, ordered by account code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        '0.itembm	科目编码           
        '1.itemmc	科目名称
        '2.zl	级别

        sSql = "select itembm"
        sSql = sSql & ",itemmc"
        sSql = sSql & ",zl"
        sSql = sSql & ",iif(jhd=1,1,-1)"
        sSql = sSql & ",0"
        sSql = sSql & " from iteminfo"
        sSql = sSql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount,
                                           mFormInfo.MyP8Client, sSql,
                                           pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSql As String = "", i As Integer, j As Integer

        ' When OnIsZZGLBal is False, a single opening balance per account is exported for the
        ' start of BegPeriod.
        If Not OnIsZZGLBal(mFormInfo) Then
            ' For the first period the year-opening balance ncye is taken as stored, with no
            ' direction applied.
            If BegPeriod = 1 Then
                sSql = "select itembm"
                sSql = sSql & " ,ncye"
                sSql = sSql & " ,0"
                sSql = sSql & " from accountcount"
                sSql = sSql & " where kjnf=" & CurYear
                sSql = sSql & " order by 1"
            Else
                ' Later periods add the net debits minus credits of all earlier months, multiplied
                ' by the direction. For BegPeriod 3 this yields
                ' tb.ncye+(tb.jf1-tb.df1+tb.jf2-tb.df2)*iif(ta.jhd=1,1,-1), so the sign applies
                ' only to the movements and not to ncye.
                sSql = "select tb.itembm"
                sSql = sSql & " ,tb.ncye+("
                For j = 1 To BegPeriod - 1
                    If j >= 2 Then sSql = sSql & "+"
                    sSql = sSql & "tb.jf" & j & "-tb.df" & j
                Next j
                sSql = sSql & ")*iif(ta.jhd=1,1,-1)"
                sSql = sSql & " ,0"
                sSql = sSql & " from accountcount tb"
                sSql = sSql & " left join iteminfo ta on ta.itembm=tb.itembm"
                sSql = sSql & " where tb.kjnf=" & CurYear
                sSql = sSql & " order by 1"

            End If

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                               mFormInfo.MyP8Client, sSql,
                                               pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' One query per period from BegPeriod to EndPeriod. The boolean argument is False only
            ' for the first period, and the count argument is 1 here. The progress step is
            ' advanced once after the loop.
            For i = BegPeriod To EndPeriod
                ' Each row carries the account, the period number, the opening balance at the
                ' start of period i (built as in the branch above), a 0, then that period's debit
                ' jf and credit df columns and two more zeros.
                sSql = "select tb.itembm"
                sSql = sSql & " ," & i
                If i = 1 Then
                    sSql = sSql & " ,tb.ncye"
                Else
                    sSql = sSql & " ,tb.ncye+("
                    For j = 1 To i - 1
                        If j >= 2 Then sSql = sSql & "+"
                        sSql = sSql & "tb.jf" & j & "-tb.df" & j
                    Next j
                    sSql = sSql & ")*iif(ta.jhd=1,1,-1)"
                End If
                sSql = sSql & " ,0"
                sSql = sSql & " ,tb.jf" & i
                sSql = sSql & " ,tb.df" & i
                sSql = sSql & " ,0"
                sSql = sSql & " ,0"
                sSql = sSql & " from accountcount tb"
                sSql = sSql & " left join iteminfo ta on ta.itembm=tb.itembm"
                sSql = sSql & " where tb.kjnf=" & CurYear
                sSql = sSql & " order by 1"

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                                           mFormInfo.MyP8Client, sSql,
                                                           pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        ' Columns are a null, date, month, an empty string, voucher number, attachment count,
        ' account, summary, debit, credit, two zeros and zd.
        sSql = "select null"
        sSql = sSql & " ,rq"
        sSql = sSql & " ,kjyf"
        sSql = sSql & " ,''"
        sSql = sSql & " ,pzbh"
        sSql = sSql & " ,fjs"
        sSql = sSql & " ,itembm"
        sSql = sSql & " ,pzzy"
        sSql = sSql & " ,jfje"
        sSql = sSql & " ,dfje"
        sSql = sSql & " ,0"
        sSql = sSql & " ,0"
        sSql = sSql & " ,zd "
        sSql = sSql & " from account "
        sSql = sSql & " where kjnf=" & CurYear
        ' BETWEEN includes both ends, so periods 3 to 5 export months 3, 4 and 5.
        sSql = sSql & " and kjyf between " & BegPeriod & " and " & EndPeriod
        ' Rows are ordered by month, the constant column, voucher number and then date, which
        ' keeps each voucher's lines together within its month.
        sSql = sSql & " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher,
                                           mFormInfo.MyP8Client, sSql,
                                           pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
End Class
