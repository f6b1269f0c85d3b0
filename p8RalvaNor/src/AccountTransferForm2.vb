' Lets the user pick a single local account file (*.ZTT) and exports one year of its accounting
' data through the shared export class. Selecting a tree node builds a connection string and reads
' the table prefix from backupzt; it also loads the year range from distinct KJN values and fixes
' periods 1–12. Running the transfer walks the checked leaf nodes; each one sets the connection
' and calls the base batch routine. OnMyTranProc then writes the definition file and runs the
' period, project type, project, account, balance and voucher exports in that order, each
' advancing the shared progress bar. Every query builds its table names from sTableName, which
' OnLoadYear sets.
Imports CommLib
Imports CommLib.DBExpand


Public Class AccountTransferForm2

    Dim mFormInfo As New p8Form.clsForm()
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the account being selected or transferred; column 2 holds the full file path, which
    ''' is used as the database name.
    ''' </summary>
    Dim vAcct As DataRow


    Dim pAvi As CommLib.clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared values, and OnMyTranProc reloads them
    ''' before each export, so the queries use the latest selection.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Set to 0 by OnTranProjectType and passed to the later exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim mDBName As String = ""

    ''' <summary>
    ''' Built in OnLoadTreeItem or iniTranPar, then reused by OnLoadYear and OnGetOption, so one of
    ''' those must run before these queries.
    ''' </summary>
    Dim m_sConn As String
    Dim SvAcct As New ArrayList()

    Dim mServer As String
    Dim mUID As String
    Dim mPWD As String

    ''' <summary>
    ''' Table prefix read from backupzt.ZTID; fn_TBName adds it to every table name in the export
    ''' queries.
    ''' </summary>
    Dim sTableName As String


    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

#Region "import file"
    ''' <summary>
    ''' The base is called first with Nothing and then with the filled form info, which sets up
    ''' local-file collection, the Access database type, a *.ZTT account file chosen with its path
    ''' and a *.MDB data file chosen without a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Access}

        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
        mFormInfo.AcctUsePath = True
        mFormInfo.AcctFile = "*.ZTT"
        mFormInfo.AcctFileCaption = "数据文件(*.ZTT)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.MDB"
        mFormInfo.DataFileCaption = "数据文件(*.MDB)"
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' No search is supported, so an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList

        Dim vCom As New ArrayList

        Return vCom

    End Function


    ''' <summary>
    ''' Does nothing and returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err

        Exit Function
Err:

    End Function

    '返回 账套数据
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        ' Builds a one-row table that describes the chosen file; OnLoadTree uses column 5
        ' (DispName) as the node text and the whole row as the node tag.
        Dim vDt As DataTable = Nothing
        Dim t As DataTable
        Dim vR As DataRow

        ' A missing file returns Nothing, so the loop in OnLoadTree fails on vDt.Rows and its
        ' error handler shows the message.
        If System.IO.File.Exists(sFile) = False Then
            Exit Function
        End If

        t = New DataTable
        t.TableName = "AcctData"

        t.Columns.Add("ZtBh")
        t.Columns.Add("ZtName")
        t.Columns.Add("Database")

        t.Columns.Add("ServerName")
        t.Columns.Add("DBType")
        ' Typing the column as the enum keeps m_DataBaseType stored as an enum value rather than
        ' as text.
        t.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        t.Columns.Add("DispName")
        If System.IO.File.Exists(sFile) Then
            vR = t.NewRow
            ' A file holds one account, so the account number is always "001".
            vR("ZtBh") = "001"
            vR("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            vR("Database") = sFile
            vR("ServerName") = cobServer.Text
            vR("DBType") = m_DataBaseType
            vR("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            t.Rows.Add(vR)
        End If

        vDt = t

        Return vDt

    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)

        On Error GoTo Err

        Dim s As String = ""
        Dim vDt As DataTable
        Dim iMinYear As Integer
        Dim iMaxYear As Integer

        ' GetValue takes the first ZTID, and that value becomes the prefix for all later tables;
        ' for example, a prefix A01 makes the voucher header table A01_PZGL_M.
        s = "select ZTID from backupzt"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = s
        sTableName = Me.mFormInfo.MyP8Client.GetValue

        ' The years are distinct and sorted ascending, so the first row gives the earliest year
        ' and the last row the latest.
        s = "select distinct KJN from " & sTableName & "_PZGL_M order by 1"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = s
        vDt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无会稽源财务软件可用年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        Else
            iMinYear = vDt.Rows(0)(0)
            iMaxYear = vDt.Rows(vDt.Rows.Count - 1)(0)

        End If


        ' A year of zero or less stops here, before the base receives a range.
        If iMinYear <= 0 Then
            CommLib.ModPub.MsgBox("年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Periods are always 1 through 12 whatever the year. Note that it writes the shared iBegPeriod
    ''' and iEndPeriod, not this form's BegPeriod and EndPeriod.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)

        Dim dt As DataTable = Nothing
        Dim vArr As New ArrayList

        CurYear = Me.mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12

        For i = iBegPeriod To iEndPeriod
            vArr.Add(i)
        Next
        ' The base receives the list {1, 2, …, 12}.
        MyBase.OnLoadPeriod(vArr)
        Exit Function

Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    'load the tree
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Rebuilds the tree from the file's rows, tags each node with its DataRow and selects the
        ' first account.
        On Error GoTo Err

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim vDt As DataTable = Nothing
        Dim vN As TreeNode
        m_sFile = sFile

        vDt = OnLoadDataFile(sFile)

        For i = 0 To vDt.Rows.Count - 1 'init the tree
            vN = TVItems.Nodes.Add(vDt.Rows(i)(5))
            vN.Tag = vDt.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are accounts; any other node is ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ' bolConWithServer decides whether the server comes from the form info or from the IP,
            ' instance and port text boxes.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            Me.mFormInfo.MyP8Client.ConnectionString = (m_sConn)

            ' m_sConn has to be set first, because OnLoadYear opens backupzt with it and sets
            ' sTableName there.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)


            ' The customer name comes from backupzt.ZTMC and falls back to the node text when it
            ' is empty; OnGetOption runs its query a second time to fill the box.
            If OnGetOption() = "" Then
                txtCustName.Text = e.Text
            Else : txtCustName.Text = OnGetOption()
            End If

        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Walks the nodes recursively: each checked leaf tagged with a DataRow is transferred through
    ''' iniTranPar, and every other node is searched further. The return value reflects only this
    ''' level, because the results of the recursive calls are not kept.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vR As Boolean
        Dim vN As TreeNode
        For Each vN In e.Nodes

            If vN.Checked AndAlso vN.Nodes.Count = 0 AndAlso vN.Tag.GetType Is GetType(System.Data.DataRow) Then
                vR = True
                iniTranPar(vN)
            Else
                GetNode(vN)
            End If


        Next
        Return vR
    End Function

    ''' <summary>
    ''' Makes the node the current account and sets its connection before the base batch runs. The
    ''' company name is the trimmed text after "|", so "001 | Name" gives "Name".
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag

        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()

    End Function

    ''' <summary>
    ''' Input is checked before any progress bar is created. The single bar's step count comes from
    ''' clsProStep, the checked accounts are then transferred, and batch success is reported after
    ''' the walk.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vStep As New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)

        GetNode(TVItems)

        ''导出成功了
        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Reloads the year, periods, export path and export info from the shared state, so each
    ''' account uses the current settings.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean


        Dim bolRet As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        Me.iExportInfo = mArrExportInfo

        bolRet = False

        '开始导出主文件

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; periods 1..12 give 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()
        '
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            'do export period
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '期间


            'do export Project   //项目类
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            ' Each step runs only when its file type is selected. A False result returns before
            ' the later steps and before OnExportOK. Project types run before projects because
            ' they reset iMaxProjectCount.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '目录

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '会计科目清单
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '期初余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '会计分录
        End If


        mExportClass.OnExportOK()
        bolRet = True
        Return bolRet
    End Function


    ''' <summary>
    ''' Exports 12 monthly periods for CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vStr As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' A cancelled progress bar returns False without adding a step.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' Runs with an empty query and passes 1 as the count argument.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim vStr As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        vStr = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, vStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True


    End Function

    Private Function OnTranProject() As Boolean


        Dim vStr As String = ""
        OnTranProject = False


        vStr = ""
        ' iMaxProjectCount is still 0 here, since OnTranProjectType has just reset it.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vStr, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True

    End Function

    ''' <summary>
    ''' With sTableName "A01", the call ("YE", "a") gives "A01_YE a". Callers also place the alias
    ''' inside sTable, as in "YE a ".
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String

        Dim s As String

        s = sTableName & "_" & sTable
        If sAliasName <> "" Then s = s & " " & sAliasName

        Return s
    End Function


    Private Function OnTranAccount() As Boolean
        Dim vStr As String = ""
        Dim vStr1 As String = ""
        OnTranAccount = False


        ' Lists each account code found in YE for the year. The name and the balance direction
        ' come from that code's earliest-month row; JDFX true gives -1, otherwise 1. The account
        ' class is the first character of the code.
        vStr = "Select distinct KMDM ,"
        vStr = vStr & " (select top 1 KMMC "
        vStr = vStr & " from " & fn_TBName("YE")
        vStr = vStr & " where KMDM=a.KMDM and KJN=a.KJN order by KJY),"
        vStr = vStr & " LEFT(KMDM,1),"
        vStr = vStr & " (select top 1 iif(JDFX,-1,1) "
        vStr = vStr & " from " & fn_TBName("YE")
        vStr = vStr & " where KMDM=a.KMDM and KJN=a.KJN order by KJY),"
        vStr = vStr & " 0 "
        vStr = vStr & " from " & fn_TBName("YE a ")
        vStr = vStr & " where KJN=" & CurYear
        vStr = vStr & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vStr, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean
        Dim vStr As String = ""
        OnTranGLBal = False

        ' OnIsZZGLBal chooses between monthly balances for each period and a single set of
        ' year-opening balances.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then

            For lPeriod As Integer = BegPeriod To EndPeriod
                ' Joins each account's opening balance (YC_J, YC_S) in YE with the summed voucher
                ' detail from PZGL_D for the same period; JDBZ true marks a credit. Grouping by
                ' KMDM merges the two sources, so an opening of 100 and debits of 30 give the row
                ' 100, 30, 0.
                vStr = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                vStr = vStr & " FROM ( "
                vStr = vStr & " select KMDM as KMDM,"
                vStr = vStr & lPeriod & " AS QJ "
                vStr = vStr & ", YC_J AS QCYE "
                vStr = vStr & ", YC_S AS QCSL "
                vStr = vStr & ", 0 AS JFLJJE "
                vStr = vStr & ", 0 AS DFLJJE "

                vStr = vStr & ", 0 AS JFLJSL "
                vStr = vStr & ", 0 AS DFLJSL "


                vStr = vStr & " from " & fn_TBName("YE") & " "
                vStr = vStr & " where KJN=" & CurYear
                vStr = vStr & " and KJY=" & lPeriod
                vStr = vStr & " UNION ALL "
                vStr = vStr & " select KMDM as KMDM,"
                vStr = vStr & lPeriod & " AS QJ "
                vStr = vStr & ", 0 AS QCYE "
                vStr = vStr & ", 0 AS QCSL "
                vStr = vStr & ", sum(iif(JDBZ,0,JE)) AS JFLJJE "
                vStr = vStr & ", sum(iif(JDBZ,JE,0)) AS DFLJJE "

                vStr = vStr & ", sum(iif(JDBZ,0,SL)) AS JFLJSL "
                vStr = vStr & ", sum(iif(JDBZ,SL,0)) AS DFLJSL "

                vStr = vStr & " from " & fn_TBName("PZGL_D") & "  "
                vStr = vStr & " where KJN=" & CurYear
                vStr = vStr & " and KJY = " & lPeriod

                vStr = vStr & " group by KMDM "

                vStr = vStr & " )V "
                vStr = vStr & " GROUP BY V.KMDM"
                vStr = vStr & " order by 1,2"


                ' The append flag is False only for the first period, so later periods add to the
                ' same file.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vStr, pAvi, (lPeriod > BegPeriod), 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function

            Next
            ' The whole loop counts as one progress step.
            pAvi.xAddStep()
        Else
            ' Takes the year-opening amounts NC_J and NC_S from each account's row for BegPeriod.
            vStr = "Select KMDM,"
            vStr = vStr & " NC_J,"
            vStr = vStr & " NC_S "

            vStr = vStr & " from  " & fn_TBName("YE ")
            vStr = vStr & " where KJN=" & CurYear
            vStr = vStr & " and KJY=" & BegPeriod

            vStr = vStr & " order by 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vStr, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean

        Dim vStr As String = ""

        OnTranGLVoucher = False

        ' The columns are in fixed positions: a NULL, date, period, voucher type, voucher number,
        ' 0, account, summary, debit and credit amount, debit and credit quantity, and preparer.
        vStr = "Select NULL,"
        vStr = vStr & " b.PZRQ,"
        vStr = vStr & " b.KJY,"
        vStr = vStr & " b.PZLX,"
        vStr = vStr & " b.PZH,"
        vStr = vStr & " 0,"
        vStr = vStr & " a.KMDM,"
        vStr = vStr & " a.ZY,"
        vStr = vStr & " iif(JDBZ,0,JE),"
        vStr = vStr & " iif(JDBZ,JE,0),"
        vStr = vStr & " iif(JDBZ,0,SL),"
        vStr = vStr & " iif(JDBZ,SL,0),"
        vStr = vStr & " b.ZZR "
        vStr = vStr & " from " & fn_TBName("PZGL_D a ")
        vStr = vStr & " left join " & fn_TBName("PZGL_M b")
        vStr = vStr & " on a.PZH=b.PZH and a.KJY=b.KJY and a.KJN=b.KJN "
        ' Filtering on b.KJN keeps only detail lines that have a matching header within the chosen
        ' year and period range.
        vStr = vStr & " where b.KJN=" & CurYear
        vStr = vStr & " and b.KJY between " & BegPeriod & " and " & EndPeriod
        ' Sorted by period, voucher type, number and then date.
        vStr = vStr & " order by 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vStr, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


#End Region
    ''' <summary>
    ''' True when the list of selected export file types contains the value of i.
    ''' </summary>
    Public Overloads Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the first ZTMC in backupzt formatted as a string, or an empty string when the table
    ''' has no rows.
    ''' </summary>
    Private Function OnGetOption() As String
        Dim vStr As String = ""
        vStr = "Select ZTMC from backupzt"

        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = vStr

        Dim vDt As DataTable = Me.mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = CommLib.clsComm.xFormat(vDt.Rows(0)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        End If

    End Function

End Class
