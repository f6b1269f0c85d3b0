' Reads accounting sets from a local file-based database through an ODBC-registered install, lists
' them in a tree, and exports the checked sets' periods, auxiliary project types, projects,
' accounts, balances and vouchers to text files. OnP8Start configures the base form. OnP8Search or
' OnAutoSearch locates the install's ini file. OnLoadTree fills TVItems with one node per set,
' each tagged with its DataRow. Selecting a node builds m_sConn and reloads years and months.
' OnTranProc walks the checked leaves; iniTranPar re-points the connection for each one and runs
' the base batch, which reaches OnMyTranProc. OnTranProjectType must run before the account,
' balance and voucher exports, because they read the hTmpTable and iMaxProjectCount it fills.
Imports System.Data.SqlClient
Imports CommLib.DBExpand
Imports SysProg
Imports CommLib
Imports p8Form
Imports System.IO

Public Class frmGXAny

   '设置窗体信息
   Private mFormInfo As New clsForm

   '预算年度开始日期
   Private m_vBegDate() As Date
   ''' <summary>
   ''' Connection string for the currently selected set. It is rebuilt by OnLoadTreeItem and
   ''' iniTranPar and assigned to MyP8Client before every query.
   ''' </summary>
   Private m_sConn As String = ""
   ''' <summary>
   ''' Full path of the selected set's database file, taken from column 2 ("Database") of the node's
   ''' DataRow.
   ''' </summary>
   Private mDBName As String = ""
   '数据帐套行信息
   Private vAcct As DataRow
   Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
   '进度条
   Private pAvi As clsProgress
   Private m_dbArr() As ArrayList = Nothing
   Private sBegDate As String
   Private sEndDate As String
   Private strDate As String
   Private CurYear As Integer
   Private BegPeriod As Integer
   Private EndPeriod As Integer
   Private iExportInfo As ArrayList

   Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)

      ' The base start is called once with Nothing before mFormInfo is filled, and again below
      ' with the finished settings.
      Call MyBase.OnP8Start(Nothing)

      '采集方式
      mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
      '可行的数据库类型
      mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
      '安装信息
      mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
      mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
      m_DataBaseType = mFormInfo.eDataBaseType
      mFormInfo.AcctUsePath = False
      mFormInfo.AcctFile = "Quicc.ini"
      mFormInfo.AcctFileCaption = "安装路径"
      mFormInfo.DataUsePath = False
      ' Wildcard used when the user picks individual data files instead of the ini file.
      mFormInfo.DataFile = "quicc_*.DB"
      mFormInfo.DataFileCaption = "数据文件"
      '执行基类初始化
      Call MyBase.OnP8Start(mFormInfo)
   End Sub

   ''' <summary>
   ''' Returns at most one candidate, built as a Hashtable with an empty "sName" and the ini path in
   ''' "sPara". If an error occurs, the message is shown and the function value stays Nothing.
   ''' </summary>
   Public Overrides Function OnP8Search() As ArrayList

      On Error GoTo ErrHandler
      Dim hash As New Hashtable
      Dim tmpArr As New ArrayList

      '1.找帐套名
      Dim sAcctName As String = ""
      '2.找安装路径
      Dim strPath As String = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\gxcwnet", "Driver", ""))
      '如果Driver=""没有找到此驱动

      If strPath <> "" Then
         ' The ini file is looked for two directory levels above the registered driver file; for
         ' example, a driver at X\bin\a.dll gives X\quicc.ini.
         strPath = clsFile.GetParentPath(clsFile.GetParentPath(strPath)) + "\quicc.ini"
         If File.Exists(strPath) Then
            hash = New Hashtable
            hash.Add("sName", sAcctName)
            hash.Add("sPara", strPath)
            tmpArr.Add(hash)
         End If
      End If

      OnP8Search = tmpArr
      Exit Function

ErrHandler:
      Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

   End Function

   ''' <summary>
   ''' Any non-empty start parameter is taken as the ini path as-is and reports success; an empty
   ''' one returns False. Errors are swallowed and also return False.
   ''' </summary>
   Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
      On Error GoTo ErrHandler
      Dim blnFind As Boolean = False
      '从跳过来的参数中得到所需信息
      Dim sFile As String = StartPara

      OnAutoSearch = False
      Select Case sFile
         '完全路径
         Case Is <> ""
            mFormInfo.AcctFile = sFile
            OnAutoSearch = True
      End Select
      Exit Function
ErrHandler:
   End Function

   ''' <summary>
   ''' Builds one row per set listed in the ini file's "ztgl_info" section. The "count" key sets the
   ''' loop bound, and a missing or non-numeric count gives 0 rows. An index is skipped when
   ''' DB\quicc_&lt;i&gt;.db does not exist beside the ini file. On error the message is shown and
   ''' an empty, column-less table is returned.
   ''' </summary>
   Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

      On Error GoTo ErrHandler
      Dim dt As New DataTable
      OnLoadAcctFile = dt

      Dim vDt As New DataTable
      Dim sTmpFile As String
      Dim sName As String
      vDt.TableName = "AcctData"
      '账套编号
      vDt.Columns.Add("ZtBh")
      '账套名称
      vDt.Columns.Add("ZtName")
      '账套文件
      vDt.Columns.Add("Database")
      '--------此7个字段为了符合numbertable and listtable的约定
      '数据源
      vDt.Columns.Add("ServerName")
      vDt.Columns.Add("DBType")
      vDt.Columns("DBType").DataType = GetType(eDataBaseType)
      '账套编号+账套名+所属帐套主体
      vDt.Columns.Add("DispName")

      Dim i As Integer
      Dim vRow As DataRow
      ' xFormat falls back to 0 when the count cannot be read as an integer, so the loop body
      ' never runs.
      For i = 1 To clsComm.xFormat(xReadProFile(sFile, "ztgl_info", "count"), clsComm.iDataFormat.iInteger, Nothing, 0)
         sTmpFile = clsFile.GetParentPath(sFile) + "\DB\quicc_" + CStr(i) + ".db"
         If File.Exists(sTmpFile) Then
            sName = xReadProFile(sFile, "ztgl_info", CStr(i))
            ' A missing name key yields a generated label built from the index.
            If sName = "" Then sName = "第" + CStr(i) + "套帐"
            vRow = vDt.NewRow
            ' The code is i + 1 padded to three digits, so the first set (i = 1) shows as "002";
            ' the same code prefixes DispName before the "|" that iniTranPar splits on.
            vRow("ZtBh") = Format(i + 1, "000")
            vRow("ZtName") = sName
            vRow("Database") = sTmpFile
            vRow("ServerName") = Me.cobServer.Text
            vRow("DBType") = m_DataBaseType
            vRow("DispName") = Format(i + 1, "000") + "|" + sName
            vDt.Rows.Add(vRow)
         End If
      Next i

      Return vDt

ErrHandler:
      Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
      Return dt
   End Function

   ''' <summary>
   ''' Builds a single-row table for one chosen data file, using the file name without extension as
   ''' both name and display text. Returns Nothing when the file does not exist.
   ''' </summary>
   Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
      Dim vDt As DataTable = Nothing
      OnLoadDataFile = vDt
      If Not File.Exists(sFile) Then Exit Function

      Dim vRow As DataRow
      vDt = New DataTable
      vDt.TableName = "AcctData"
      '账套编号
      vDt.Columns.Add("ZtBh")
      '账套名称
      vDt.Columns.Add("ZtName")
      '账套文件
      vDt.Columns.Add("Database")
      '--------此7个字段为了符合numbertable and listtable的约定
      '数据源
      vDt.Columns.Add("ServerName")
      vDt.Columns.Add("DBType")
      vDt.Columns("DBType").DataType = GetType(eDataBaseType)
      '账套编号+账套名+所属帐套主体
      vDt.Columns.Add("DispName")

      If File.Exists(sFile) Then

         vRow = vDt.NewRow
         vRow("ZtBh") = "001"

         vRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
         vRow("Database") = sFile
         vRow("ServerName") = Me.cobServer.Text
         vRow("DBType") = m_DataBaseType

         vRow("DispName") = clsComm.xGetFileNameWOExt(sFile)

         vDt.Rows.Add(vRow)
      End If

      OnLoadDataFile = vDt
   End Function

   ''' <summary>
   ''' The base is first reset with (0, 0). Because the query sorts ascending, the first row gives
   ''' the earliest year and the last row the latest. When the table is missing or empty, both years
   ''' stay 0 and that pair is passed on.
   ''' </summary>
   Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
      Dim iBegYear As Integer
      Dim iLastYear As Integer
      Dim blnOK As Boolean

      ' This call happens before On Error is set, so a failure here is not caught by ErrHandler.
      MyBase.OnLoadYear(0, 0)

      On Error GoTo ErrHandler
      Dim sSql As String

      sSql = "SELECT distinct Year"
      sSql = sSql & " FROM yek "
      sSql = sSql & " order by 1"

      mFormInfo.MyP8Client.ConnectionString = m_sConn
      mFormInfo.MyP8Client.CommandText = sSql
      Dim vTmpTable As DataTable = mFormInfo.MyP8Client.GetDataTable

      blnOK = (Not IsNothing(vTmpTable) AndAlso vTmpTable.Rows.Count <> 0)
      If Not blnOK Then
         ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
         GoTo SetP8Value
      End If

      iBegYear = CInt(vTmpTable.Rows(0).Item(0))
      iLastYear = CInt(vTmpTable.Rows(vTmpTable.Rows.Count - 1).Item(0))

SetP8Value:

      Call MyBase.OnLoadYear(iBegYear, iLastYear)
      Exit Function

ErrHandler:
      Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

   End Function

   ''' <summary>
   ''' Lists the distinct months recorded in yek for mFormInfo.iBegYear and passes them to the base.
   ''' An empty result passes an empty list after warning the user.
   ''' </summary>
   Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
      Dim blnOK As Boolean

      On Error GoTo ErrHandler
      MyBase.OnLoadPeriod(Nothing)

      Dim sSql As String
      Dim vTmpTable As DataTable = Nothing
      Dim vArr As New ArrayList
      Dim i As Integer

      ' Months are read only for the starting year, so a year range spanning several years still
      ' shows the first year's months.
      CurYear = mFormInfo.iBegYear

      sSql = "select distinct month "
      sSql = sSql & " from yek"
      sSql = sSql & " where year = " & CurYear
      sSql = sSql & " order by 1"

      mFormInfo.MyP8Client.ConnectionString = m_sConn
      mFormInfo.MyP8Client.CommandText = sSql
      vTmpTable = mFormInfo.MyP8Client.GetDataTable

      blnOK = (Not IsNothing(vTmpTable) AndAlso vTmpTable.Rows.Count <> 0)
      If Not blnOK Then
         ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
         GoTo SetP8Value
      End If

      For i = 0 To vTmpTable.Rows.Count - 1
         vArr.Add(vTmpTable.Rows(i).Item(0))
      Next i

SetP8Value:
      '将信息传入基类
      Call MyBase.OnLoadPeriod(vArr)
      Exit Function

ErrHandler:
      Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

   End Function

   ''' <summary>
   ''' Chooses the source by collect style: the ini file in eAcct mode, otherwise the single data
   ''' file. Each row becomes a root node whose Tag is the row itself.
   ''' </summary>
   Public Overrides Sub OnLoadTree(ByVal sFile As Object)

      On Error GoTo ErrHandler
      Dim vRoot As TreeNode
      Dim vRow As DataRow

      m_DataBaseType = mFormInfo.eDataBaseType
      TVItems.Nodes.Clear()
      Dim vDt As DataTable = Nothing

      '如果为单体方式, 则加载账套信息文件只提示帐套
      If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
         vDt = OnLoadAcctFile(mFormInfo.mAcctFile)
      Else
         '如果要根据数据文件建立帐套信息,则如下这样处理
         vDt = OnLoadDataFile(sFile)
      End If

      Dim inti As Integer
      For inti = 0 To vDt.Rows.Count - 1
         vRow = vDt.Rows(inti)
         ' Index 5 is DispName, the sixth column added in both loaders.
         vRoot = TVItems.Nodes.Add(vRow(5))
         vRoot.Tag = vDt.Rows(inti)
      Next

      TVItems.ExpandAll()
      ' Selecting the first set triggers the same year and period loading as a user click.
      Call OnSelectFristAcct(TVItems)
      Exit Sub

ErrHandler:
      Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

   End Sub

   ''' <summary>
   ''' Runs only for nodes tagged with a DataRow. It builds the connection from the set's database
   ''' path, falling back to user "dba" and a default password when the text boxes are empty, then
   ''' refreshes years and months.
   ''' </summary>
   Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)

      Dim sPWD As String '保存密码
      Dim sUID As String '保存用户名

      If e.Tag.GetType Is GetType(DataRow) Then
         vAcct = CType(e.Tag, DataRow)
         mDBName = vAcct.Item(2)
         txtCustName.Text = e.Text

         If Me.txtUID.Text <> "" Then
            sUID = Me.txtUID.Text
         Else
            sUID = "dba"
         End If

         If Me.txtPWD.Text <> "" Then
            sPWD = Me.txtPWD.Text
         Else
            sPWD = "DB_PASSWORD_PLACEHOLDER"
         End If

         m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", sUID, sPWD, "", "", "")

         OnLoadYear(0, 0)
         OnLoadPeriod(Nothing)
      End If
   End Sub

   ''' <summary>
   ''' Recursively visits every node. Each checked leaf holding a DataRow is exported at once
   ''' through iniTranPar, and other nodes are descended into. The result is True only when a
   ''' qualifying node is found at this level; results from deeper calls are discarded.
   ''' </summary>
   Private Function GetNode(ByVal e) As Boolean
      Dim xNode As TreeNode

      For Each xNode In e.Nodes
         '如果选中并且是到最底层
         If xNode.Checked AndAlso xNode.Nodes.Count = 0 AndAlso _
             xNode.Tag.GetType Is GetType(DataRow) Then

            GetNode = True
            '2001-7-16修改根据节点取不同的连接
            Call iniTranPar(xNode)
         Else

            Call GetNode(xNode)

         End If
      Next xNode
   End Function

   ''' <summary>
   ''' Prepares and runs the export for one set. It sets vAcct, mDBName, the company name and the
   ''' connection, then starts the base batch, which uses that state.
   ''' </summary>
   Private Function iniTranPar(ByVal e As TreeNode) As Boolean
      Dim sPWD As String '保存密码
      Dim sUID As String   '保存用户名
      vAcct = CType(e.Tag, DataRow)
      mDBName = vAcct.Item(2)

      If Me.txtUID.Text <> "" Then
         sUID = Me.txtUID.Text
      Else
         sUID = "dba"
      End If

      If Me.txtPWD.Text <> "" Then
         sPWD = Me.txtPWD.Text
      Else
         sPWD = "DB_PASSWORD_PLACEHOLDER"
      End If

      ' Display text "002|Name" yields company name "Name"; text without "|" is used whole.
      If InStr(e.Text, "|") > 0 Then
         sCompanyName = Trim(Split(e.Text, "|")(1))
      Else
         sCompanyName = Trim(e.Text)
      End If

      m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", sUID, sPWD, "", "", "")
      ' Assigned here because the export routines query through MyP8Client without always
      ' resetting its connection string.
      mFormInfo.MyP8Client.ConnectionString = m_sConn

      OnTranBatch()

   End Function


   ''' <summary>
   ''' Validates input, creates a one-bar progress dialog sized by clsProStep, exports every checked
   ''' set in tree order, and then signals batch completion. It returns False in every path, since
   ''' no value is assigned.
   ''' </summary>
   Public Overrides Function OnTranProc() As Boolean
      Dim blnOK As Boolean

      If Not OnCheckInput() Then Exit Function

      pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
      mFormInfo.TranPgr = DirectCast(pAvi, IProgress)

      Dim ProStp As New clsProStep(Me)

      pAvi.xSetProgressStep(ProStp.OnGetSetp, 0)

      Call GetNode(TVItems)

      OnTranBatchOK()
   End Function
   Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
      ' Val converts the enum to its number, which is then looked up in the enabled file-type
      ' list.
      CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
   End Function

   ''' <summary>
   ''' Runs per set inside the batch. It captures the year and period range, writes the definition
   ''' file, then runs each enabled export in a fixed order. Any export that fails or is stopped
   ''' ends the function with False, before OnExportOK is reached.
   ''' </summary>
   Public Overrides Function OnMyTranProc() As Boolean
      m_dbArr = Nothing
      Dim blnOK As Boolean = False

      'a-初始化导出所需变量
      CurYear = Me.iCurYear
      BegPeriod = Me.iBegPeriod
      EndPeriod = Me.iEndPeriod
      sExportPath = Me.sTmpExportPath
      iExportInfo = Me.mArrExportInfo


      blnOK = False
      '创建数据库定义文件
      pAvi.xSetTipText("正在创建主文件...")

      ' The period count passed is EndPeriod - BegPeriod + 1; periods 3 through 5 give 3.
      If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then GoTo NoProc

      pAvi.xAddStep()

      '账套基本信息
      If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

         If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
         ' Must come before the account, balance and voucher exports, which build one column per
         ' project type from hTmpTable and iMaxProjectCount.
         If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
         If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
         If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
         If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
         If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function


      End If

      mExportClass.OnExportOK()
      blnOK = True
      Return blnOK

NoProc:
      Exit Function
   End Function

   '导出会计期间表
   Private Function OnTranPeriod() As Boolean
      Dim sTableName As String = ""
      Dim blnOK As Boolean = False

      'a-初始化导出所需变量
      blnOK = mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client)
      If Not blnOK Then GoTo NoProc
      If pAvi.xStoped Then Exit Function
      pAvi.xAddStep()

      Return True

NoProc:
      Exit Function
   End Function


   Dim hTmpTable As DataTable '其它凭证取科长的辅助和数据字典用
   Dim iMaxProjectCount As Integer '其它凭证取科长的辅助和数据字典用

   '导出核算项目类别
   Private Function OnTranProjectType() As Boolean
      Dim sSql As String = ""
      Dim blnOK As Boolean = False

      sSql = "select fzbz"
      sSql = sSql & " from fzhsk "
      sSql = sSql & " order by 1"

      mFormInfo.MyP8Client.ConnectionString = m_sConn
      mFormInfo.MyP8Client.CommandText = sSql
      hTmpTable = mFormInfo.MyP8Client.GetDataTable

      If IsNothing(hTmpTable) OrElse hTmpTable.Rows.Count = 0 Then
         ModPub.MsgBox("该核算项目数已经丢失!", MsgBoxStyle.Critical, "")
         iMaxProjectCount = 0
      Else
         iMaxProjectCount = hTmpTable.Rows.Count
      End If


      'a-初始化导出所需变量
      sSql = "select fzbz"
      sSql = sSql & ",fzmc"
      sSql = sSql & " from fzhsk "
      sSql = sSql & " order by 1"

      If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then GoTo NoProc

      If pAvi.xStoped Then Exit Function
      pAvi.xAddStep()

      Return True

NoProc:
      Exit Function
   End Function

   '导出核算项目
   Private Function OnTranProject() As Boolean
      Dim sSql As String = ""
      Dim blnOK As Boolean = False

      'a-初始化导出所需变量
      sSql = "select fzbz"
      sSql = sSql & ",fzdm"
      sSql = sSql & ",fzmc"
      ' Pads each project row with an empty string and two constant 1 columns to fit the export
      ' file's column layout.
      sSql = sSql & ",'',1,1"
      sSql = sSql & " from fzdmk "
      sSql = sSql & " order by 1"

      If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then GoTo NoProc

      If pAvi.xStoped Then Exit Function
      pAvi.xAddStep()

      Return True

NoProc:
      Exit Function
   End Function


   '导出会计科目
   Private Function OnTranAccount() As Boolean
      Dim sSql As String = ""
      Dim blnOK As Boolean = False
      Dim intI As Integer

      'a-初始化导出所需变量
      sSql = "SELECT kmdm"
      sSql = sSql & ",kmmc"
      sSql = sSql & ",km" '帐面科目
      sSql = sSql & ",case when yefx='0' then 1 else -1 end " '余额方向
      ' With single-character codes, a flag string like '*A*B*' has length 5, and (5-1)/2 gives 2
      ' attached types.
      sSql = sSql & ",((length(fzbz)-1) /2)"

      For intI = 0 To iMaxProjectCount - 1
         sSql = sSql & ",case when fzbz like '%*" & hTmpTable.Rows(intI).Item(0) & "*%' then '" & hTmpTable.Rows(intI).Item(0) & "' else '' end"
      Next
      sSql = sSql & " FROM kmk"
      sSql = sSql & " Order by 1"

      If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo NoProc

      If pAvi.xStoped Then Exit Function

      pAvi.xAddStep()
      blnOK = True

      Return blnOK


NoProc:
      Exit Function
   End Function

   ''' <summary>
   ''' Two layouts are possible. The per-period layout writes one block per month, carrying opening
   ''' balance, debit, credit and quantities. The other layout writes only BegPeriod's opening
   ''' balances, split into one column per project type.
   ''' </summary>
   Private Function OnTranGLBal() As Boolean
      Dim sSql As String = ""
      Dim blnOK As Boolean = False
      Dim intI As Integer, intJ As Integer, intTmp As Integer

      If clsFormExpand.OnIsZZGLBal(mFormInfo) Then


         For intJ = BegPeriod To EndPeriod
            sSql = "select y.kmdm,"
            sSql = sSql & intJ
            sSql = sSql & " ,y.qcye "
            sSql = sSql & " ,y.qcysl "
            sSql = sSql & " ,y.jje "
            sSql = sSql & " ,y.dje "
            sSql = sSql & " ,y.ssl "
            sSql = sSql & " ,y.fsl "
            sSql = sSql & " FROM yek y"
            sSql = sSql & " ,kmk k"
            sSql = sSql & " Where y.kmdm = k.kmdm"
            sSql = sSql & " and y.year = " & CurYear
            sSql = sSql & " and y.month = " & intJ
            sSql = sSql & " ORDER BY 1,2 "

            '导出到文本
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, CBool(intJ > BegPeriod), 1, "") Then GoTo NoProc
            If pAvi.xStoped Then GoTo NoProc
         Next
      Else
         sSql = "select y.kmdm"

         For intI = 0 To iMaxProjectCount - 1
            sSql = sSql & ",case "
            ' Per type column: blank when the balance row has no auxiliary, the row's fzdm when
            ' its type matches, '无' when the account carries the type but the row belongs to
            ' another, and blank otherwise.
            sSql = sSql & " when y.fzbz = ''" & " or y.fzbz is null then ''"
            sSql = sSql & " when k.fzbz like '%*" & hTmpTable.Rows(intI).Item(0) & "*%' then "
            sSql = sSql & " case when y.fzbz = '" & hTmpTable.Rows(intI).Item(0) & "' then y.fzdm else '无' end"
            sSql = sSql & " else '' "
            sSql = sSql & " end"
         Next
         sSql = sSql & ",y.qcye"
         sSql = sSql & ",y.qcysl"
         sSql = sSql & " FROM yek y"
         sSql = sSql & " ,kmk k"
         sSql = sSql & " Where y.kmdm = k.kmdm"
         sSql = sSql & " and y.year = " & CurYear
         sSql = sSql & " and y.month = " & BegPeriod
         sSql = sSql & " ORDER BY 1"

         '导出到文本
         For intTmp = 1 To iMaxProjectCount
            sSql = sSql & "," & intTmp + 1
         Next
         If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo NoProc
         If pAvi.xStoped Then GoTo NoProc
      End If

      pAvi.xAddStep()

      blnOK = True

      Return blnOK
NoProc:
      Exit Function
   End Function

   ''' <summary>
   ''' Exports voucher lines for the selected period range, in month, voucher class, number and row
   ''' order. The class name is looked up from pzlk. Quantity goes to the debit side only when jje
   ''' is non-zero and to the credit side only when dje is non-zero.
   ''' </summary>
   Private Function OnTranGLVoucher() As Boolean
      Dim sSql As String = ""
      Dim blnOK As Boolean = False
      Dim strField As String, strValue As String
      Dim intI As Integer

      'a-初始化导出所需变量
      sSql = ""

      sSql = "SELECT NULL"
      sSql = sSql & ",m.rq"
      sSql = sSql & ",m.kjmonth"
      sSql = sSql & ",(select pzlmc from pzlk where pzlh = m.pzlh)"
      sSql = sSql & ",m.pzh"
      sSql = sSql & ",m.fjs"
      sSql = sSql & ",m.kmdm"

      For intI = 0 To iMaxProjectCount - 1

         ' strField is the position of the marker "*<code>-" inside fzdm, and 0 when that type is
         ' absent from the line.
         strField = "charindex('*" & hTmpTable.Rows(intI).Item(0) & "-',fzdm)"

         ' The value starts after the marker. For fzdm "*T-123*" the marker is at 1, so the start
         ' is 1+2+1 = 4, giving "123*". The next step cuts that at the first "*", leaving "123".
         strValue = "substring(fzdm, " + strField + "+" & 2 + Len(hTmpTable.Rows(intI).Item(0)) & ", length(fzdm)- " & strField & "+" & 2 + Len(hTmpTable.Rows(intI).Item(0)) & ")"

         '按分割符截取辅助代码
         sSql = sSql & ",case when " + strField + ">0"
         sSql = sSql & " then " + "substring(" + strValue + ",1 ,charindex ('*', " + strValue + ")-1)"
         sSql = sSql & " else ''"
         sSql = sSql & " end"
      Next intI
      sSql = sSql & ",m.zy"
      sSql = sSql & ",m.jje"
      sSql = sSql & ",m.dje"
      sSql = sSql & ",case when m.jje<>0 then m.sl else 0 end"
      sSql = sSql & ",case when m.dje<>0 then m.sl else 0 end"
      sSql = sSql & ",m.lry"
      sSql = sSql & " FROM pzk m"
      sSql = sSql & " Where m.kjyear=" & CurYear
      sSql = sSql & " and m.kjmonth between " + BegPeriod.ToString + " and " + EndPeriod.ToString
      sSql = sSql & " order by m.kjmonth,m.pzlh,m.pzh,m.row_sort"

      '导出到文本()
      If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then GoTo NoProc

      If pAvi.xStoped Then Exit Function

      pAvi.xAddStep()
      blnOK = True
      Return blnOK

NoProc:
      Exit Function
   End Function


   ''' <summary>
   ''' Prefixes the table with mDBName only for Oracle and appends an optional alias; for example,
   ''' fn_TBName("kmk", "k") on other databases returns "kmk k".
   ''' </summary>
   Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String


      If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
         fn_TBName = mDBName & "." & sTableName
      Else
         fn_TBName = sTableName
      End If


      If sAliasName <> "" Then
         '如果有别名
         fn_TBName += " " & sAliasName
      End If

   End Function

End Class
