' Builds a directory-based account export form. A chosen data folder becomes one tree node whose
' row holds the folder path and display text. Selecting a node builds the connection string and
' reloads years and periods. Running the transfer walks the checked nodes, reconnects per account,
' and writes the define file followed by period, project type, project, account, opening balance
' and voucher files in that order. The fields m_sConn, CurYear, BegPeriod, EndPeriod and pAvi are
' shared state: each export reads them, so they must be set before the export steps run.
Imports System.Data.SqlClient
Imports SysProg
Imports p8Form
Imports CommLib
Imports CommLib.DBExpand.eDataBaseType
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsComm.eExportInfo
Imports CommLib.clsExportTran.eExportFileType
Imports CommLib.clsComm.ePeriodType
Imports CommLib.clsComm.iDataFormat
Imports System.IO

''' <summary>
''' The form's hooks are called by frmP8Form. Selection state lives in vAcct, mDBName and m_sConn
''' and is overwritten for each account processed.
''' </summary>
Public Class DbfExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' The collection settings handed to the base form, and the client used by every query and
    ''' export here.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The DataRow tag of the account currently selected or being exported. Columns 2 and 5 are
    ''' read as path and display text.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. Every export step reads it for stop checks and step counts, so the
    ''' export steps need OnTranProc to run first.
    ''' </summary>
    Dim pAvi As clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Start from the global values. OnMyTranProc reloads them because OnLoadPeriod overwrites
    ''' BegPeriod and EndPeriod with 1 and 12.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Set from mFormInfo in OnLoadTree. GetSQLValues uses it to create its own client.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_FoxProv
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 in OnTranProjectType, then passed to the account, balance and voucher exports, so
    ''' its value depends on that order.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' The folder path from column 2 of the current account row.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Set in OnLoadDataFile and again per account, and copied into mFormInfo.MyP8Client before
    ''' queries run.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' The base is called first with Nothing and then with the filled settings: local-file
    ''' collection, finance export only, a single database type, and a path rather than a file.
    ''' </summary>
    Public Overrides Sub OnP8Start(vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择财务数据文件存放路径"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Always returns an empty list, because the search condition is never built.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        '等系统辅助
        Dim arrSearch As ArrayList
        Dim SearchedItems As New Hashtable
        arrSearch = New ArrayList
        Dim sWhere As String = ""
        Return arrSearch
    End Function
    ''' <summary>
    ''' Exits before the handler, so the result is always the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(StartPara As String) As Boolean
        '辅助第一次显示时就查询
        On Error GoTo L0
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Returns Nothing when the folder does not exist. OnLoadTree then fails on DBName.Rows and its
    ''' handler shows the message.
    ''' </summary>
    Private Function OnLoadDataFile(sFile As String) As DataTable
        '----------------------------------------------------------------------------
        If Not System.IO.Directory.Exists(sFile) Then
            Exit Function
        End If
        ' Built before the table because GetSQLValues below queries through this string.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile)
        '----------------------------------------------------------------------------

        Dim DBDist As DataTable = New DataTable
        DBDist.TableName = "AcctData"
        DBDist.Columns.Add("ZtBh")
        DBDist.Columns.Add("ZtName")
        DBDist.Columns.Add("Database")
        DBDist.Columns.Add("ServerName")
        DBDist.Columns.Add("DBType")
        ' Typed so the stored enum value keeps its type in the row.
        DBDist.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        DBDist.Columns.Add("DispName")
        If System.IO.Directory.Exists(sFile) Then
            Dim newrow As DataRow
            newrow = DBDist.NewRow()
            ' One row per folder, always numbered "01".
            newrow.Item("ZtBh") = "01"
            newrow.Item("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            newrow.Item("Database") = sFile
            newrow.Item("ServerName") = cobServer.Text
            newrow.Item("DBType") = m_DataBaseType
            ' Produces "01|" plus the kuser name, for example "01|Name". GetSQLValues returns ""
            ' on failure, giving "01|". OnLoadTreeItem and iniTranPar take the text after "|" as
            ' the company name.
            newrow.Item("DispName") = "01" & "|" & GetSQLValues(m_sConn, "select fname from kuser")
            DBDist.Rows.Add(newrow)
        End If
        Return DBDist
    End Function


    ''' <summary>
    ''' 获得所有年度
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns>Boolen</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        ' Clears the base year list before the range from kcr is known.
        MyBase.OnLoadYear(0, 0)
        Dim dstYearList As DataTable
        Dim iBeginYear As Integer
        Dim iLastYear As Integer
        On Error GoTo Err_H
        Dim strSQL As String = ""
        ' Years are sorted ascending. With years Y1<Y2<Y3, row 0 is Y1 and the last row is Y3,
        ' which are passed as (Y1, Y3) below.
        strSQL = "select distinct year(frq) from kcr order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dstYearList = mFormInfo.MyP8Client.GetDataTable
        ' On an empty result both values stay 0, and the base still receives (0, 0) after the
        ' message.
        If IsNothing(dstYearList) OrElse dstYearList.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iLastYear = dstYearList.Rows(0)(0)
            iBeginYear = dstYearList.Rows(dstYearList.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iLastYear, iBeginYear)
        Exit Function
Err_H:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' 获得所有期间
    ''' </summary>
    ''' <returns>Boolen</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(arrPeriod As ArrayList) As Boolean
        ' arrPeriod is ignored. The list is always periods 1 to 12, and the shared BegPeriod and
        ' EndPeriod fields are overwritten.
        On Error GoTo Err_H
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim mBeginYear As Integer
        Dim arr As New ArrayList
        mBeginYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
Err_H:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' 根据提供的数据源进行填充树形结构
    ''' </summary>
    ''' <param name="sFile">数据源</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Rebuilds the tree from scratch. Any error, including a Nothing table from
        ' OnLoadDataFile, ends in the message box.
        On Error GoTo Err_H
        Dim DBName As DataTable = New DataTable()
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        DBName = Nothing
        '-----------------------------------------------------------------
        m_sFile = sFile
        ' In account style the stored account file replaces the path passed in.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            DBName = OnLoadDataFile(mFormInfo.mAcctFile)
        Else
            DBName = OnLoadDataFile(sFile)
        End If
        For i As Integer = 0 To DBName.Rows.Count - 1
            ' Column 5 is DispName, so the node text has the "01|name" form.
            Dim node As TreeNode = TVItems.Nodes.Add(DBName.Rows(i)(5))
            node.Tag = DBName.Rows(i)
        Next
        '-------------------------------------------------------------------
        TVItems.ExpandAll()
        ' Selecting the first node triggers OnLoadTreeItem, which loads years and periods for it.
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_H:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled, and a missing folder stops the call before the
    ''' connection changes.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = OnlyText(vAcct.Item(2))
            If Not System.IO.Directory.Exists(mDBName) Then Exit Sub
            '--------------------------------------------------------------------
            If InStr(e.Text, "|") > 0 Then sCompanyName = Trim(Split(e.Text, "|")(1)) Else sCompanyName = Trim(e.Text)
            ' Either the configured server settings or the manually typed IP, instance and port
            ' are used. The same choice is repeated in iniTranPar.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                '采用手动输入时
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            '-----------------------------------------------------------------------
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)

        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Depth-first walk. A checked leaf with a DataRow tag is exported through iniTranPar. Every
    ''' other child is searched recursively, so unchecked leaves cost nothing and checked parents
    ''' are descended into.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim eChild As TreeNode
        For Each eChild In e.Nodes
            If eChild.Checked AndAlso eChild.Nodes.Count = 0 AndAlso eChild.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(eChild)
            Else
                GetNode(eChild)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets up the connection the same way as OnLoadTreeItem and then runs OnTranBatch for this one
    ''' account. A missing folder skips the account silently.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If Not System.IO.Directory.Exists(mDBName) Then Exit Function
        If InStr(e.Text, "|") > 0 Then sCompanyName = Trim(Split(e.Text, "|")(1)) Else sCompanyName = Trim(e.Text)
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd)
        Else
            '采用手动输入时
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Validation must pass first. The progress bar and its step total exist before GetNode starts
    ''' any export, and OnTranBatchOK runs once after all accounts.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        Dim vProSteps As clsProStep
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        vProSteps = New clsProStep(Me)
        pAvi.xSetProgressStep(vProSteps.OnGetSetp)
        GetNode(TVItems)  '//各帐套全部执行


        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Reloads the globals because selecting an account runs OnLoadPeriod, which sets BegPeriod
        ' to 1 and EndPeriod to 12.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        Dim Is_OK As Boolean
        Is_OK = False


        '//----------------------------------------------------------------------------
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1. For periods 3 to 5 that is 3. A failure
        ' here stops all later files.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType _
                                          , iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()


        ' Each file runs only if selected. The first failure or stop returns False and skips
        ' OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
#Region "基础资料"
    '-----------------------------------------------------------------------------------------------------------
    '// 期间
    Private Function OnTranPeriod() As Boolean
        '// 期间
        Dim strSQL As String = ""
        Dim Is_OK As Boolean = False
        ' Passes 12 and 0 as fixed arguments with the current year. A stop after success returns
        ' False without counting the step.
        If mExportClass.xExportPeriod(sExportPath, iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' After a stop the step is not counted and the function returns False.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Is_OK = True
        Return Is_OK
    End Function

    '// 项目类别
    Private Function OnTranProjectType() As Boolean
        '// 项目类别
        Dim strSQL As String = ""
        Dim Is_OK As Boolean = False
        ' Reset before the project exports so the later steps receive a fresh count.
        iMaxProjectCount = 0

        ' Passes an empty query string together with the project type file type.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Is_OK = True
        Return Is_OK
    End Function

    '// 项目
    Private Function OnTranProject() As Boolean
        '// 项目
        Dim strSQL As String = ""
        Dim Is_OK As Boolean = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Is_OK = True
        Return Is_OK
    End Function



    '// 会计科目
    Private Function OnTranAccount() As Boolean
        '// 会计科目
        Dim strSQL As String = ""
        Dim Is_OK As Boolean = False
        ' Columns are code, name, first character of code, direction (' 1' when fcr is 'R',
        ' otherwise '-1'), 0, parent code, fjc, and 1 when fbz is 'M', otherwise 0.
        strSQL = "select fpzh"
        strSQL += " ,fmc"
        strSQL += " ,left(fpzh,1)"
        strSQL += " ,iif(fcr='R',' 1','-1')"
        strSQL += " ,0"
        strSQL += " ,fsjbm"
        strSQL += " ,fjc"
        strSQL += " ,iif(fbz='M',1,0) "
        strSQL += " from kpz "
        strSQL += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Is_OK = True
        Return Is_OK
    End Function

    '// 会计科目余额
    Private Function OnTranGLBal() As Boolean
        '// 会计科目余额

        Dim strSQL As String = ""
        Dim Is_OK As Boolean = False

        ' In this mode one query runs per period. Each query reads that period's fjeye, fjer and
        ' fjec columns, so periods 3 to 5 read fjeye3, fjeye4 and fjeye5 in turn.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim iPeriod As Integer
            For iPeriod = BegPeriod To EndPeriod
                strSQL = "select b.fpzh"
                strSQL += " ," & iPeriod
                strSQL += " ,fjeye" & iPeriod
                strSQL += " ,0 "
                strSQL += " ,fjer" & iPeriod
                strSQL += " ,fjec" & iPeriod
                strSQL += " ,0"
                strSQL += " ,0"
                ' The balance table name carries the year, as in "kzc" followed by CurYear, so
                ' each year needs its own table.
                strSQL += " from kzc" & CurYear
                strSQL += " a left join kpz b on a.fbsh=b.fbsh "
                ' The left join with a not-null test keeps only balances whose fbsh matches a kpz
                ' row with fbz 'M'.
                strSQL += " where b.fpzh is not null and b.fbz='M'"
                strSQL += " order by 1"

                ' The sixth argument is False for the first period and True for each later one.
                ' Over periods 3 to 5 the calls get False, True, True.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, iPeriod <> BegPeriod) = False Then
                    Exit Function
                End If
            Next
        Else
            ' Otherwise a single query reads only the fjeye column chosen by xFormat(BegPeriod).
            strSQL = "select b.fpzh"
            strSQL += " ,fjeye" & xFormat(BegPeriod)
            strSQL += " ,0 "
            strSQL += " from kzc" & CurYear
            strSQL += " a left join kpz b on a.fbsh=b.fbsh "
            strSQL += " where b.fpzh is not null and b.fbz='M'"
            strSQL += " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) = False Then
                Exit Function
            End If
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Is_OK = True
        Return Is_OK
    End Function
    Private Function OnTranGLVoucher() As Boolean
        ' 凭证
        Dim strSQL As String = ""
        Dim Is_OK As Boolean = False
        ' Amounts go to the debit column when fcr is 'R' and to the credit column when fcr is 'C'.
        ' Entry rows are filtered to CurYear and months BegPeriod to EndPeriod.
        strSQL = "select ''"
        strSQL += " ,a.frq"
        strSQL += " ,month(a.frq)"
        strSQL += " ,''"
        strSQL += " ,a.fjzh"
        strSQL += " ,0"
        strSQL += " ,b.fpzh"
        strSQL += " ,a.fzy"
        strSQL += " ,iif(a.fcr='R',a.fje,0000000000.00)"
        strSQL += " ,iif(a.fcr='C',a.fje,0000000000.00)"
        strSQL += " ,0"
        strSQL += " ,0"
        strSQL += " ,c.fjzr "
        strSQL += " from kcr a "
        strSQL += " left join kpz b on a.fbsh=b.fbsh "
        strSQL += " left join kdj c on a.fdjh=c.fdjh "
        strSQL += " where year(a.frq)=" & CurYear
        strSQL += " and month(a.frq) between " & BegPeriod & " and " & EndPeriod
        ' Column 3 is the month, 4 is the constant empty text, 5 is fjzh and 2 is the date, so
        ' entries sort by month, then fjzh, then date.
        strSQL += " order by 3,4,5,2 " '这种排序方式才是金蝶重排凭证号的结果

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Is_OK = True
        Return Is_OK
    End Function
    '------------------------------------------------------------------------------------------------
#End Region

    '// 是否导此类数据
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number, which is compared against the global list of selected
        ' file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Uses a separate client, so mFormInfo.MyP8Client keeps its settings. Any error or empty value
    ''' yields "".
    ''' </summary>
    Private Function GetSQLValues(sConn As String, sSQL As String) As String
        On Error GoTo Err_H
        Dim objClient As P8Client = New P8Client(m_DataBaseType)
        GetSQLValues = ""
        objClient.ConnectionString = sConn
        objClient.CommandText = sSQL
        ' A Nothing result fails on ToString and is absorbed by the handler, also giving "".
        Dim sValue As String = xFormat(objClient.GetValue.ToString, iDataFormat.iString)
        If sValue <> "" Then Return sValue
        Exit Function
Err_H:
    End Function
End Class
