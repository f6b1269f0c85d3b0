' Exports financial data from SQL Server databases into export files through the p8Form base form.
' OnLoadTree fills TVItems with one node per account set and stores that set's DataRow in the
' node's Tag. Selecting a node runs OnLoadTreeItem, which keeps the row in vAcct and then loads
' years and periods. OnTranProc walks the checked nodes, points MyP8Client at each row's database
' and calls OnTranBatch. OnMyTranProc writes the define file and then runs the period, project
' type, project, account, balance and voucher steps in that order, each gated by CheckExportFile
' and sharing CurYear, BegPeriod, EndPeriod, sExportPath, iMaxProjectCount and the pAvi progress
' object.
Imports System.IO

Imports p8Form
Imports CommLib.clsComm
Imports SysProg
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand


Public Class AccountExportForm9

  Inherits p8Form.frmP8Form
#Region "窗体定制"
  ''' <summary>
  ''' Carries the collect type, database type, years and the MyP8Client connection that every
  ''' loading and export step reads or sets.
  ''' </summary>
  Private mFormInfo As New clsForm
  Private m_sFile As String     '帐套路径
  ''' <summary>
  ''' Current account-set row, taken from a tree node's Tag. Both table shapes built below put the
  ''' database name at index 3, the name at index 1 and the number at index 0.
  ''' </summary>
  Private vAcct As DataRow
  Private pAvi As clsProgress

#End Region
#Region "转换过程"
  ''' <summary>
  ''' These start from the shared values when the form is created and are copied again at the start
  ''' of OnMyTranProc, so the export uses the latest period range.
  ''' </summary>
  Dim CurYear As Integer = iCurYear
  Dim BegPeriod As Integer = iBegPeriod
  Dim EndPeriod As Integer = iEndPeriod
  Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
  Dim iExportInfo As ArrayList = mArrExportInfo
  Dim m_sConn As String
  '======预收款==============
  Dim iMaxProjectCount As Integer
  Dim dict As Dictionary(Of String, Object)
  Dim mZTNO As String
#End Region

#Region "AddOn继承函数,完成目录树的初始化和加载帐套科目"

  ''' <summary>
  ''' 初始化控件
  ''' </summary>
  ''' <param name="vClsForm"></param>
  ''' <remarks></remarks>
  Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
    ' The base start is called first with Nothing, and then again once mFormInfo is limited to
    ' database collection, financial export and SQL Server.
    MyBase.OnP8Start(Nothing)
    mFormInfo.eCollectType = clsComm.eCollectType.DataBase
    mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
    mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
    MyBase.OnP8Start(mFormInfo)
  End Sub

  ''' <summary>
  ''' 初始化帐套列表
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function OnP8Search() As System.Collections.ArrayList
    ' An empty list means search offers no account sets; OnAutoSearch likewise always reports
    ' False.
    Return New ArrayList
  End Function
  ''' <summary>
  ''' 自动搜索帐套
  ''' </summary>
  ''' <param name="StartPara"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
    Return False
  End Function
  ''' <summary>
  ''' 加载文件帐套
  ''' </summary>
  ''' <param name="sFile"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
    ' On any error a message is shown and the function falls through, returning Nothing. An empty
    ' path returns Nothing without opening a connection.
    On Error GoTo Err
    If sFile = "" Then Return Nothing
    Return OnLoadDataFile(sFile)
Err:
    ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
  End Function
  ''' <summary>
  ''' 加载新兴sql服务器帐套文件
  ''' </summary>
  ''' <param name="sFile">文件路径</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
    Dim dtDataFile As DataTable = Nothing
    ' A missing file returns Nothing with no message, so OnLoadTree simply shows an empty tree.
    If Not File.Exists(sFile) Then
      Exit Function
    Else
      ' The file path is passed in the database position of the connection string, together with
      ' the server, user and password from the form controls.
      m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
      Dim sSql As String = "select zcmc,qyrq,zxtmc,zcm,zcrq from P_ZXTQY_ZT"
      mFormInfo.MyP8Client.ConnectionString = m_sConn
      mFormInfo.MyP8Client.CommandText = sSql
      Dim dtData As New DataTable
      dtData = mFormInfo.MyP8Client.GetDataTable
      Dim dtTmp As New DataTable

      ' Column 2 (DispName) becomes the tree node text and column 3 (Database) is later read as
      ' vAcct(3) to rebuild the connection.
      dtTmp.TableName = "SQLData"
      dtTmp.Columns.Add("ZtBh")
      dtTmp.Columns.Add("ZtName")
      dtTmp.Columns.Add("DispName")
      dtTmp.Columns.Add("Database")

      ' With no source rows a message is shown and Nothing is returned, which stops OnLoadTree.
      If IsNothing(dtData) OrElse dtData.Rows.Count = 0 Then
        ModPub.MsgBox("无新兴财务帐套信息!", MsgBoxStyle.Information, "")
        Exit Function
      Else
        Dim iRow As Integer
        Dim drNext As DataRow
        ' Rows whose first column formats to empty are skipped, but ZtBh follows the source
        ' position. If only the second of three rows is empty, the kept rows get "001" and "003".
        For iRow = 0 To dtData.Rows.Count - 1
          '                      <年度 ,账套名称 ,帐套编号 ,数据库名称 >
          If clsComm.xFormat(dtData.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
            '--增加一个科目
            drNext = dtTmp.NewRow
            drNext.Item("ZtBh") = Format(iRow + 1, "000")
            drNext.Item("ZtName") = clsComm.xFormat(dtData.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0)
            drNext.Item("DispName") = clsComm.xFormat(dtData.Rows(iRow)(0), clsComm.iDataFormat.iString, Nothing, 0)
            ' Every row gets the same file path, so all account sets found here share one
            ' database.
            drNext.Item("Database") = sFile
            dtTmp.Rows.Add(drNext)
          End If
        Next
      End If
      Return dtTmp
    End If

  End Function
  ''' <summary>
  ''' 加载新兴财务服务器帐套信息
  ''' </summary>
  ''' <remarks></remarks>
  Private Function OnLoadAcctMore() As DataTable
    On Error GoTo Err
    Dim dtAcct As New DataTable
    Dim iArrExportInfo As New ArrayList
    Dim iRow As Integer
    Dim dtDataFile As DataTable = Nothing


    Dim sSql As String
    Dim iRowCount As Integer
    Dim drNext As DataRow
    Dim MyConn As String
    MyConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

    ' Element 0 of the search result is read as a table whose first column holds database names;
    ' these go into three-part names below.
    dtDataFile = DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "ZW_XKM", 0)(0)
    If dtDataFile Is Nothing OrElse dtDataFile.Rows.Count = 0 Then
      ModPub.MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
      Exit Function
    End If

    dtAcct.TableName = "AcctData"
    dtAcct.Columns.Add("AcctNum")
    dtAcct.Columns.Add("AcctName")
    dtAcct.Columns.Add("DispName")
    dtAcct.Columns.Add("DBName")
    dtAcct.Columns.Add("sConn")

    ' AcctNum restarts at 1 for each database, so two databases each yield numbers 1, 2, and so
    ' on, and numbers can repeat across databases.
    For iRow = 0 To dtDataFile.Rows.Count - 1
      sSql = "select zcmc from [" & dtDataFile.Rows(iRow)(0) & "].dbo.P_ZXTQY_ZT  order by 1"
      mFormInfo.MyP8Client.CommandText = sSql
      Dim AcctList = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
      ' xSQL_GetRows returns values indexed as (column, row), so the second dimension's upper
      ' bound is the last row index.
      For iRowCount = 0 To UBound(AcctList, 2)
        drNext = dtAcct.NewRow
        drNext.Item("AcctNum") = iRowCount + 1
        drNext.Item("AcctName") = AcctList(0, iRowCount)
        drNext.Item("DispName") = AcctList(0, iRowCount)
        drNext.Item("DBName") = dtDataFile.Rows(iRow)(0)
        ' Each row keeps its own connection string to its own database, built from the same server
        ' and login.
        drNext.Item("sConn") = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, CStr(dtDataFile.Rows(iRow)(0)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        dtAcct.Rows.Add(drNext)
      Next
    Next
    If dtAcct Is Nothing Or dtAcct.Rows.Count = 0 Then
      ModPub.MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
      Exit Function
    End If

    Return dtAcct
Err:
    ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
  End Function
  ''' <summary>
  ''' 加载年度
  ''' </summary>
  ''' <param name="iStartYear"></param>
  ''' <param name="iEndYear"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
    ' Years come from distinct KSND values sorted ascending, so the first row is the earliest and
    ' the last the latest. With KSND values 1, 2 and 3 the base receives 1 and 3.
    On Error GoTo Err
    Dim bRet As Boolean
    MyBase.OnLoadYear(0, 0)
    Dim sSql As String = ""

    ' vAcct(3) is the database name from the selected row.
    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
    mFormInfo.MyP8Client.ConnectionString = m_sConn
    sSql = "Select distinct KSND "
    sSql += " from ZW_XKM "
    sSql += " order by 1"
    mFormInfo.MyP8Client.CommandText = sSql
    Dim dtYears = mFormInfo.MyP8Client.GetDataTable
    ' With no years a message is shown and the base is called with the 0, 0 that were passed in.
    If IsNothing(dtYears) OrElse dtYears.Rows.Count = 0 Then
      ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
    Else
      iStartYear = dtYears.Rows(0)(0)
      iEndYear = dtYears.Rows(dtYears.Rows.Count - 1)(0)
    End If
    MyBase.OnLoadYear(iStartYear, iEndYear)
    Return bRet

Err:
    ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    Return False
  End Function
  ''' <summary>
  ''' 加载会计期间
  ''' </summary>
  ''' <param name="arrPeriod"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
    ' The arrPeriod argument is ignored. CurYear comes from mFormInfo.iBegYear, and the range is
    ' fixed to months 1 through 12.
    On Error GoTo Err
    Dim bRet As Boolean
    Dim iRowCount As Integer

    MyBase.OnLoadPeriod(Nothing)
    Dim dtPeriod As DataTable = Nothing
    Dim iArrExportInfo As New ArrayList

    CurYear = mFormInfo.iBegYear
    iBegPeriod = 1
    iEndPeriod = 12

    ' The loop runs EndPeriod minus BegPeriod plus one times, here 12 − 1 + 1 = 12, adding the
    ' values 1 to 12.
    For iRowCount = 0 To iEndPeriod - iBegPeriod
      iArrExportInfo.Add(iBegPeriod + iRowCount)
    Next

    MyBase.OnLoadPeriod(iArrExportInfo)

    Return bRet

Err:
    ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    Return False
  End Function

  ''' <summary>
  ''' 加载目录树
  ''' </summary>
  ''' <param name="sFile">帐套文件路径</param>
  ''' <remarks></remarks>
  Public Overrides Sub OnLoadTree(ByVal sFile As Object)
    ' With the eAcct style the path is loaded as a file. Otherwise SQL Server lists account sets
    ' across all matching databases, and other database types load from the path.
    On Error GoTo Err
    m_DataBaseType = mFormInfo.eDataBaseType
    TVItems.Nodes.Clear()
    Dim dtDataFile As DataTable = Nothing

    Dim iRow As Integer

    m_sFile = sFile


    '加载帐套目录
    If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
      dtDataFile = OnLoadAcctFile(sFile)
    Else
      If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
        dtDataFile = OnLoadAcctMore()
      Else
        dtDataFile = OnLoadDataFile(sFile)
      End If
    End If
    If dtDataFile Is Nothing Then Exit Sub

    For iRow = 0 To dtDataFile.Rows.Count - 1
      ' Column 2 is DispName in both table shapes, so the node shows the account-set name and
      ' keeps its whole row.
      Dim vNode As TreeNode = TVItems.Nodes.Add(dtDataFile.Rows(iRow)(2))
      vNode.Tag = dtDataFile.Rows(iRow)
    Next
    TVItems.ExpandAll()
    Me.OnSelectFristAcct(Me.TVItems)
    Exit Sub
Err:
    ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
  End Sub
  ''' <summary>
  ''' 加载帐套信息
  ''' </summary>
  ''' <param name="e">目录信息节点</param>
  ''' <remarks></remarks>
  Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
    ' Only nodes tagged with a DataRow are handled. Years load before periods because OnLoadPeriod
    ' reads mFormInfo.iBegYear.
    If e.Tag.GetType Is GetType(DataRow) Then
      vAcct = e.Tag
      OnLoadYear(0, 0)
      OnLoadPeriod(Nothing)
      sCompanyName = vAcct(1)
    End If

  End Sub
  ''' <summary>
  ''' 执行所有目录的转换
  ''' </summary>
  ''' <returns>是否执行成功</returns>
  ''' <remarks></remarks>
  Public Overrides Function OnTranProc() As Boolean
    ' If the input check fails, the function returns the default False and nothing is exported.
    If Not OnCheckInput() Then Exit Function

    '创建进度控件
    pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
    mFormInfo.TranPgr = pAvi

    '获得每一步进度
    Dim vProSteps As New clsProStep(Me)
    pAvi.xSetProgressStep(vProSteps.OnGetSetp, 0)

    '批量开始转换帐套
    Dim iRow As Integer
    For iRow = 0 To Me.TVItems.Nodes.Count - 1
      '如果选中，则进行转换
      If Me.TVItems.Nodes(iRow).Checked Then
        ' For each checked node, vAcct supplies the company name (index 1), mZTNO (index 0) and
        ' the database (index 3) for a fresh connection before OnTranBatch runs.
        vAcct = IIf(IsNothing(Me.TVItems.Nodes(iRow).Tag), "", Me.TVItems.Nodes(iRow).Tag)
        sCompanyName = vAcct(1)
        mZTNO = vAcct(0)

        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.OnTranBatch()
      End If
    Next

    ' Called once after all checked account sets are done.
    Me.OnTranBatchOK()
    Return True

  End Function
#End Region
#Region "转换过程"
  Public Overrides Function OnMyTranProc() As Boolean
    Dim bRet As Boolean = False
    CurYear = iCurYear
    BegPeriod = iBegPeriod
    EndPeriod = iEndPeriod

    sExportPath = sTmpExportPath
    iExportInfo = mArrExportInfo

    pAvi.xSetTipText("正在创建主文件...")
    ' The period count is EndPeriod − BegPeriod + 1, so months 1 to 12 give 12. If the define file
    ' fails, the function returns False and no data step runs.
    If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1L, 0L, "", "") Then Exit Function

    pAvi.xAddStep()
    ' The data steps run only when financial export is among the selected export kinds.
    If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
      '期间
      If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
      '======预收款==============
      iMaxProjectCount = 0

      '基本信息
      If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function  '项目分类
      If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function   '项目
      If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目
      If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '科目余额
      If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function  '凭证
    End If

    Call mExportClass.OnExportOK()
    Return True
  End Function
#End Region

#Region "导入数据"
  Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
    ' Val turns the enum into a number so it matches the numeric entries in the selected file-type
    ' list.
    Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
  End Function
  Private Function OnTranPeriod() As Boolean
    Dim sSql As String = ""
    OnTranPeriod = False
    ' Writes 12 monthly periods for CurYear.
    If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

    ' After each export a user stop makes the step return False, which also halts the rest of the
    ' chain in OnMyTranProc.
    If pAvi.xStoped Then Exit Function
    pAvi.xAddStep()

    OnTranPeriod = True
  End Function

  Private Function OnTranProjectType() As Boolean
    Dim sSql As String = ""
    OnTranProjectType = False
    '工程分类
    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

    If pAvi.xStoped Then Exit Function
    pAvi.xAddStep()

    OnTranProjectType = True
  End Function

  Private Function OnTranProject() As Boolean
    Dim sSql As String = ""
    OnTranProject = False
    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function


    If pAvi.xStoped Then Exit Function
    pAvi.xAddStep()

    OnTranProject = True
  End Function


  ''' <summary>
  ''' 导入科目
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function OnTranAccount() As Boolean
    Dim sSql As String = ""

    OnTranAccount = False
    ' The query returns, per kmh, a name, a leading digit, a sign, a zero, a parent code, a level
    ' and a leaf flag. Table names get CurYear appended to zw_mxhz and zw_mxk.
    sSql = "select t1.kmh"
    sSql &= ",t2.kmmc"
    sSql &= ",left(t1.kmh,1)"
    ' The sign is 1 when kmh starts with 1 or 4, and −1 otherwise. The balance query multiplies
    ' amounts by the same rule.
    sSql &= ",case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end"
    sSql &= ",0 " & vbCr
    ' The parent is the largest shorter code that prefixes kmh. For 10010101 with 1001 and 100101
    ' present, MAX picks 100101, and a top code gets ''.
    sSql &= ",(SELECT isnull(MAX(kmh),'') " & _
          "FROM (select kmh from zw_mxhz" & CurYear & " where not (yc=0 and jl=0 and dl=0) union select kmh from zw_mxk" & CurYear & ") a " & _
          "WHERE t1.kmh LIKE kmh + '%' and t1.kmh>kmh)" & vbCr
    ' Level is one plus the number of prefix codes. In that example, 10010101 has two prefixes and
    ' gets level 3; a code with none gets level 1.
    sSql &= ",(SELECT case when count(*)=0 then 1 else count(*)+1 end " & _
          "FROM (select kmh from zw_mxhz" & CurYear & " where not (yc=0 and jl=0 and dl=0) union select kmh from zw_mxk" & CurYear & ") b " & _
          "WHERE t1.kmh LIKE kmh + '%' and t1.kmh>kmh)" & vbCr
    ' The flag is 1 only when no longer code starts with this kmh, marking a leaf.
    sSql &= ",(SELECT case when count(*)=0 then 1 else 0 end " & _
          "FROM (select kmh from zw_mxhz" & CurYear & " where not (yc=0 and jl=0 and dl=0) union select kmh from zw_mxk" & CurYear & ") c " & _
          "WHERE kmh LIKE t1.kmh  + '%' and kmh>t1.kmh)" & vbCr
    ' The code set is the union of zw_mxhz codes with any nonzero yc, jl or dl and all zw_mxk
    ' codes. UNION removes duplicates, so each kmh appears once.
    sSql &= " from (select kmh from zw_mxhz" & CurYear & " where not (yc=0 and jl=0 and dl=0) union select kmh from zw_mxk" & CurYear & ") t1" & vbCr
    ' A LEFT JOIN keeps codes that have no ZW_XKM row; their name column is then
    ' null.
    sSql &= " left join ZW_XKM t2 on t1.kmh=t2.kmh" & vbCr
    sSql &= " order by 1"

    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

    If pAvi.xStoped Then Exit Function
    pAvi.xAddStep()

    OnTranAccount = True
  End Function
  ''' <summary>
  ''' 导入科目余额
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function OnTranGLBal() As Boolean
    Dim sSql As String = ""
    OnTranGLBal = False
    ' When OnIsZZGLBal holds, every month of CurYear is exported with signed yc, JH and DH.
    ' Otherwise only the rows for BegPeriod are exported, with signed yc.
    If OnIsZZGLBal(mFormInfo) Then
      sSql = "SELECT t1.kmh"
      sSql &= ",right(t1.rq,2)"
      sSql &= ",t1.yc*(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end)"
      sSql &= ",0" & vbCr
      sSql &= ",t1.JH *(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end) " & vbCr
      sSql &= ",t1.DH *(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end) " & vbCr
      sSql &= ",0" & vbCr
      sSql &= ",0" & vbCr
      sSql &= " from zw_mxhz" & CurYear & " t1" & vbCr
      ' Rows are limited to CurYear by the first four characters of rq, and the last two
      ' characters give the month.
      sSql &= " WHERE left(t1.rq,4)=" & CurYear
      sSql &= "  Order by 1,2"

    Else
      sSql = "SELECT t1.kmh"
      sSql &= ",t1.yc*(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end)"
      sSql &= ",0" & vbCr
      sSql &= " from zw_mxhz" & CurYear & " t1" & vbCr
      sSql &= " WHERE left(t1.rq,4)=" & CurYear
      ' The two-character month text is compared with the number BegPeriod, so '01' matches 1
      ' under SQL Server's implicit conversion.
      sSql &= "and right(t1.rq,2)= " & BegPeriod & " " & vbCr
      sSql &= " Order by 1,2"
    End If

    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

    If pAvi.xStoped Then Exit Function
    pAvi.xAddStep()

    OnTranGLBal = True
  End Function
  ''' <summary>
  ''' 导入凭证表
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function OnTranGLVoucher() As Boolean
    Dim sSql As String = ""
    OnTranGLVoucher = False

    ' The voucher rows carry a null first column, the date, its month, a fixed '记' type, pzh, kmh,
    ' zy, jfje, dfje and mc. Sorting by month, the constant type, pzh and then date groups each
    ' voucher's lines.
    sSql = "SELECT null" & _
                 ",t1.rq" & _
                 ",month(t1.rq)" & _
                 ",'记'" & _
                 ",t1.pzh" & _
                 ",0" & _
                 ",t1.kmh" & _
                 ",t1.zy" & _
                 ",t1.jfje" & _
                 ",t1.dfje" & _
                 ",0" & _
                 ",0" & _
                 ",mc" & vbCr
    sSql &= " FROM zw_mxk" & CurYear & " t1 " & vbCr
    ' Only months from BegPeriod through EndPeriod of the CurYear detail table are exported; both
    ' ends are inclusive.
    sSql &= " WHERE month(t1.rq) between " & BegPeriod & " and " & EndPeriod & " " & vbCr
    sSql &= " order by 3,4,5,2"

    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

    If pAvi.xStoped Then Exit Function
    pAvi.xAddStep()

    OnTranGLVoucher = True
  End Function


#End Region

End Class
