' A migration form that connects to a SQL Server, lists databases that hold a ComProfile table,
' and shows their active accounts in a tree. It exports the chosen accounts' financial data to
' files through mExportClass. Selecting an account node sets the shared fields vAcct, ZTID,
' mDBName and m_sConn, which the year loader and every query builder read. On transfer, GetNode
' walks the checked account leaves and sets up each connection through iniTranPar before calling
' the base batch routine. OnMyTranProc then writes the define file, periods, project types,
' projects, accounts, balances and vouchers in that order, and stops at the first export that
' fails.
Imports System.Data
Imports CommLib
Imports CommLib.DBExpand
Imports SysProg


''' <summary>
''' Overrides the frmP8Form hooks for start, year, period, tree loading and transfer, and keeps the
''' selected account's state in the private fields below.
''' </summary>
Public Class frmYIDASQL
	Inherits p8Form.frmP8Form


	'全局对象区
	'SQL 服务器帐号设置======================
	Private mFormInfo As New p8Form.clsForm         '当前窗体定义对象
	Private m_sFile As String = ""
	''' <summary>
	''' The account row taken from a tree node's Tag, with the AcctData columns that OnLoadAcct
	''' builds.
	''' </summary>
	Private vAcct As DataRow
	''' <summary>
	''' Created in OnTranProc and shared by every OnTran* method for step counting and stop checks.
	''' </summary>
	Private pAvi As clsProgress
	Private lPeriodCount As Integer
	Private lDays As Integer
	''' <summary>
	''' CurYear, BegPeriod and EndPeriod start from the shared globals and are copied from them
	''' again at the start of OnMyTranProc, so the SQL filters use the values chosen at transfer
	''' time.
	''' </summary>
	Private CurYear As Integer = iCurYear                       '当前年度
	Private BegPeriod As Integer = iBegPeriod                   '会计期间
	Private EndPeriod As Integer = iEndPeriod                   '会计期间
	''' <summary>
	''' Chooses how fn_TBName qualifies table names; OnLoadTree overwrites it from mFormInfo before
	''' any query is built.
	''' </summary>
	Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer  '数据库类型
	Private iExportInfo As ArrayList = mArrExportInfo
	''' <summary>
	''' Passed to the account, balance and voucher exports; both OnMyTranProc and OnTranProjectType
	''' set it to 2.
	''' </summary>
	Private iMaxProjectCount As Integer                       '帐套行数

	''' <summary>
	''' The database currently being read. OnLoadTree sets it for each database before OnLoadAcct,
	''' and iniTranPar and OnLoadTreeItem set it for each account; fn_TBName uses it as the Oracle
	''' prefix.
	''' </summary>
	Private mDBName As String = ""                              '当期那数据库名称
	''' <summary>
	''' Connection string for the selected account's database, built in OnLoadTreeItem and
	''' iniTranPar and read by OnLoadYear.
	''' </summary>
	Private m_sConn As String
	Private SvAcct As New ArrayList
	''' <summary>
	''' The account NUMBER from column 0 of the tag row; OnLoadYear puts it into the WHERE clause as
	''' is, without quotes.
	''' </summary>
	Private ZTID As String
	''' <summary>
	''' The base start is called once with Nothing and again after mFormInfo is set for database
	''' collection, financial export and SQL Server.
	''' </summary>
	Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
		MyBase.OnP8Start(Nothing)
		'初始化访问基础数据库
		mFormInfo.eCollectType = clsComm.eCollectType.DataBase
		mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
		mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
		mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
		MyBase.OnP8Start(mFormInfo)
	End Sub
	''' <summary>
	''' No search criteria are offered, so an empty list is returned.
	''' </summary>
	Public Overrides Function OnP8Search() As ArrayList
		Dim mArrList As New ArrayList
		Return mArrList
	End Function
	Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
		'本函数没有实现任何功能，需要用户实现
		On Error GoTo L0
		Return False
		Exit Function
		L0:
	End Function
	''' <summary>
	''' Connects to mDBName, by server name or by IP, instance and port depending on
	''' bolConWithServer, and reads ComProfile rows with IsSecurityActivated=1. These are copied
	''' into an AcctData table with columns ZtBh, ZtName, Database, ServerName, DBType and DispName.
	''' </summary>
	Public Function OnLoadAcct() As DataTable
		On Error GoTo L0
		Dim mdtAcct As New DataTable
		' Assigning the empty table first means the no-rows path and the error handler both return
		' an empty, non-null table.
		OnLoadAcct = mdtAcct

		Dim sConnectionString As String
		If bolConWithServer Then
			sConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
		Else
			sConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
		End If
		Dim Sql As String
		' NAME is selected twice: column 1 feeds DispName and column 2 feeds ZtName, so both hold
		' the same text. Rows are sorted by NUMBER.
		Sql = " SELECT  NUMBER, NAME,NAME"
		Sql &= " FROM  " & fn_TBName("ComProfile", "")
		Sql &= " WHERE IsSecurityActivated=1 "
		Sql &= " order by 1"
		mFormInfo.MyP8Client.ConnectionString = sConnectionString
		mFormInfo.MyP8Client.CommandText = Sql
		mdtAcct = mFormInfo.MyP8Client.GetDataTable()

		Dim mdt As New DataTable
		mdt.TableName = "AcctData"
		mdt.Columns.Add("ZtBh")
		mdt.Columns.Add("ZtName")
		mdt.Columns.Add("Database")
		mdt.Columns.Add("ServerName")
		mdt.Columns.Add("DBType")
		' Typed as the enum so the stored m_DataBaseType keeps its type when it is read back.
		mdt.Columns("DBType").DataType = GetType(eDataBaseType)
		mdt.Columns.Add("DispName")

		If IsNothing(mdtAcct) OrElse mdtAcct.Rows.Count = 0 Then
			ModPub.MsgBox("易达财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
			Return OnLoadAcct
		End If

		For i As Integer = 0 To mdtAcct.Rows.Count - 1
			Dim mdr As DataRow
			' Rows whose NUMBER formats to an empty string are skipped.
			If clsComm.xFormat(mdtAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
				mdr = mdt.NewRow
				mdr("ZtBh") = clsComm.xFormat(mdtAcct.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
				mdr("ZtName") = clsComm.xFormat(mdtAcct.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
				' Database comes from mDBName, so the caller must set it before this call.
				' ServerName is cobServer.Text even when the connection uses an IP address.
				mdr("Database") = mDBName
				mdr("ServerName") = cobServer.Text
				mdr("DBType") = m_DataBaseType
				mdr("DispName") = clsComm.xFormat(mdtAcct.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
				mdt.Rows.Add(mdr)
			End If
		Next

		Return mdt
		Exit Function
		L0:
		ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
	End Function
	''' <summary>
	''' Connects to master and asks DBExpand.xSQL_FindDB about the ComProfile table. OnLoadTree
	''' reads element 0 of the returned list as a DataTable of database names. An empty list shows a
	''' message.
	''' </summary>
	Private Function OnLoadDB() As ArrayList
		On Error GoTo L0
		Dim iDBList As New ArrayList
		OnLoadDB = iDBList
		' A blank server name is replaced with "." before the connection string is built.
		If cobServer.Text = "" Then cobServer.Text = "."
		'连接到服务器，列出所有的数据库
		Dim sConnectionString As String
		If bolConWithServer Then
			sConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
		Else
			sConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
		End If


		mFormInfo.MyP8Client.ConnectionString = sConnectionString
		iDBList = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ComProfile", 0)
		If iDBList.Count = 0 Then
			ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
		End If
		Return iDBList
		Exit Function
		L0:
		ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
	End Function
	''' <summary>
	''' Resets the base year range with 0,0, then reads YearTrxnBgn and Period1Year for account ZTID
	''' over m_sConn. Only the first row is used. With no rows, a message is shown and 0,0 is passed
	''' on, because both locals keep their default.
	''' </summary>
	Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
		Dim pbeginYear As Integer
		Dim pendsYear As Integer
		MyBase.OnLoadYear(0, 0)
		On Error GoTo L0

		Dim sSql As String = ""

		sSql = "select distinct YearTrxnBgn, Period1Year from   "
		sSql &= " " & fn_TBName("ComProfile", "")
		sSql &= " where NUMBER=" & ZTID

		sSql &= " order by 1"

		mFormInfo.MyP8Client.ConnectionString = m_sConn
		mFormInfo.MyP8Client.CommandText = sSql
		Dim vTab As DataTable = mFormInfo.MyP8Client.GetDataTable

		If IsNothing(vTab) OrElse vTab.Rows.Count = 0 Then
			ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
		Else
			pbeginYear = CInt(vTab.Rows(0)(0))
			pendsYear = CInt(vTab.Rows(0)(1))
		End If
		MyBase.OnLoadYear(pbeginYear, pendsYear)
		Exit Function
		L0:
		ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
	End Function

	''' <summary>
	''' The argument is ignored. It sets CurYear from mFormInfo.iBegYear and always offers periods 1
	''' to 12.
	''' </summary>
	Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
		On Error GoTo L0
		MyBase.OnLoadPeriod(Nothing)


		Dim dt As DataTable = Nothing

		'初始化会计期间
		Dim iLastPeriod As ArrayList = New ArrayList
		CurYear = mFormInfo.iBegYear  '当前年度
		' These assign the shared iBegPeriod and iEndPeriod, not the BegPeriod and EndPeriod
		' fields; OnMyTranProc copies them later.
		iBegPeriod = 1
		iEndPeriod = 12

		For ik As Integer = iBegPeriod To iEndPeriod
			iLastPeriod.Add(ik)
		Next

		MyBase.OnLoadPeriod(iLastPeriod)

		Exit Function
		L0:
		ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
	End Function

	''' <summary>
	''' Rebuilds the tree with one root per database, tagged with its name. Under each root goes one
	''' child per account, labelled by DispName and tagged with its DataRow. Databases without
	''' accounts keep an empty root. The first account is selected at the end.
	''' </summary>
	Public Overrides Sub OnLoadTree(ByVal vData As Object)
		On Error GoTo L0

		' Synced before any fn_TBName call so table qualification matches the form's database
		' type.
		m_DataBaseType = mFormInfo.eDataBaseType

		TVItems.Nodes.Clear()
		Dim mdtAcct As DataTable
		Dim iDBList As ArrayList = OnLoadDB()
		If iDBList.Count = 0 Then
			Exit Sub
		End If

		'显示命令
		Dim rootNode1 As TreeNode
		Dim mnode As TreeNode

		Dim dbtable As DataTable = iDBList(0)
		Dim mdr As DataRow
		For i As Integer = 0 To dbtable.Rows.Count - 1
			rootNode1 = TVItems.Nodes.Add(dbtable.Rows(i)(0))
			rootNode1.Tag = dbtable.Rows(i).Item(0)
			' Must be set before OnLoadAcct, which reads it for both the connection and the
			' Database column.
			mDBName = dbtable.Rows(i).Item(0)

			mdtAcct = OnLoadAcct()
			If IsNothing(mdtAcct) OrElse mdtAcct.Rows.Count = 0 Then
				Continue For
			End If
			mdtAcct.TableName = "AcctData"

			Dim iCount As Integer = mdtAcct.Rows.Count
			For ik As Integer = 0 To iCount - 1
				mdr = mdtAcct.Rows(ik)
				' Index 5 is DispName in the AcctData layout (ZtBh 0, ZtName 1, Database 2,
				' ServerName 3, DBType 4, DispName 5).
				mnode = rootNode1.Nodes.Add(mdr.Item(5))       '加入帐套名称
				mnode.Tag = mdtAcct.Rows(ik)
			Next
			rootNode1.Expand()
		Next

		OnSelectFristAcct(TVItems)
		Exit Sub
		L0:
		ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
	End Sub

	''' <summary>
	''' Only account nodes, whose Tag is a DataRow, do anything; database nodes carry a string Tag
	''' and return. It sets the account state and connection, then loads the year and then the
	''' periods.
	''' </summary>
	Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
		'初始化年度
		Dim sTag As String = ""

		If e.Tag.GetType Is GetType(DataRow) Then
			'加载会计期间，截止日期等信息
			vAcct = CType(e.Tag, DataRow)
			ZTID = vAcct(0)
			mDBName = CStr(vAcct("Database"))
			txtCustName.Text = e.Text

			If bolConWithServer Then
				m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
			Else
				m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
			End If
			mFormInfo.MyP8Client.ConnectionString = m_sConn

			OnLoadYear(0, 0)
			OnLoadPeriod(Nothing)
		Else
			Return
		End If
	End Sub

	'获得选择节点的所有下级节点
	Private Function GetNode(ByVal e As Object) As Boolean
		' Recursive walk. A checked leaf with a DataRow tag is transferred through iniTranPar, and
		' every other node is searched further. Accounts are therefore found under a database root
		' whether or not the root is checked. The result is True only when a direct child at that
		' level was handled, because recursive results are discarded.
		For Each mNode As TreeNode In e.Nodes
			If mNode.Checked AndAlso mNode.Nodes.Count = 0 AndAlso mNode.Tag.GetType Is GetType(DataRow) Then
				GetNode = True
				iniTranPar(mNode)
			Else
				GetNode(mNode)
			End If
		Next
	End Function
	''' <summary>
	''' Sets the per-account state and connection before the base batch runs. The company name is
	''' the text after the first "|", trimmed, so "01 | Name" gives "Name"; text without "|" is used
	''' whole.
	''' </summary>
	Private Function iniTranPar(ByVal e As TreeNode) As Boolean
		vAcct = CType(e.Tag, DataRow)
		ZTID = vAcct(0)
		mDBName = CStr(vAcct("Database"))
		If InStr(e.Text, "|") > 0 Then
			sCompanyName = Trim(Split(e.Text, "|")(1))
		Else
			sCompanyName = Trim(e.Text)
		End If

		If bolConWithServer Then
			m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
		Else
			m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
		End If

		mFormInfo.MyP8Client.ConnectionString = m_sConn

		MyBase.OnTranBatch()
	End Function
	''' <summary>
	''' Stops when the base input check fails. Otherwise it builds a one-bar progress indicator
	''' whose step count comes from clsProStep.OnGetSetp, transfers every checked account, and calls
	''' OnTranBatchOK.
	''' </summary>
	Public Overrides Function OnTranProc() As Boolean
		If Not MyBase.OnCheckInput() Then Exit Function
		'进度指示器设置
		pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
		mFormInfo.TranPgr = pAvi          '保存接口
		Dim FProStep As New p8Form.clsProStep(Me)
		pAvi.xSetProgressStep(FProStep.OnGetSetp, 0)

		GetNode(TVItems)

		'全部完成了
		MyBase.OnTranBatchOK()
	End Function

	''' <summary>
	''' Runs the export for one account. Each data export runs only when CheckExportFile lists its
	''' type, and any failure returns False before OnExportOK.
	''' </summary>
	Public Overrides Function OnMyTranProc() As Boolean
		CurYear = iCurYear                       '当前年度
		BegPeriod = iBegPeriod                   '会计期间
		EndPeriod = iEndPeriod                   '会计期间
		sExportPath = sTmpExportPath
		iExportInfo = mArrExportInfo
		iMaxProjectCount = 2

		'' 导定义文件
		pAvi.xSetTipText("正在创建主文件...")
		' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 pass 12.
		If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType _
		, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then Exit Function
		pAvi.xAddStep()

		'' 如果导定义文件，则需要导基础数据
		If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

			If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
			' This sets iMaxProjectCount to 2, as above, for the account, balance and voucher
			' exports.
			If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
			If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

			If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
			If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
			If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
		End If

		mExportClass.OnExportOK()

		OnMyTranProc = True
	End Function

	''' <summary>
	''' Exports 12 monthly periods for CurYear over the current connection.
	''' </summary>
	Private Function OnTranPeriod() As Boolean
		Dim sCondition As String = ""
		OnTranPeriod = False   ''设置过程为错误处理

		If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
			Exit Function
		End If
		'检查一次是否被踩,使返回函数马上得到返回值
		If pAvi.xStoped Then Exit Function
		pAvi.xAddStep()
		OnTranPeriod = True
	End Function

	Private Function OnTranProjectType() As Boolean
		Dim sCondition As String = ""
		iMaxProjectCount = 2
		OnTranProjectType = False   ''设置过程为错误处理

		' SELECT DISTINCT of constants gives one row when the table has any rows and none when it
		' is empty. A D type is written only if departments exist, and a W type only if customers
		' exist.
		sCondition = "select  distinct 'D','部门' from " & fn_TBName("Department", "")
		sCondition &= " UNION ALL "
		sCondition &= " select  distinct 'W','往来单位' from  " & fn_TBName("Customer", "")
		If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client _
				, sCondition, pAvi, False, 1, "") = False Then Exit Function
		If pAvi.xStoped Then Exit Function
		pAvi.xAddStep()
		OnTranProjectType = True
	End Function

	''' <summary>
	''' Departments are written as type D; customers and vendors are both written as type W. Rows
	''' with an empty Code are left out. Because of UNION ALL, a code used by both a customer and a
	''' vendor gives two W rows. Rows are sorted by type, then code.
	''' </summary>
	Private Function OnTranProject() As Boolean
		Dim sCondition As String = ""

		OnTranProject = False   ''设置过程为错误处理

		sCondition = "select distinct 'D'"
		sCondition &= ",Code"
		sCondition &= ",Name"
		sCondition &= ",N''"
		sCondition &= ",1"
		sCondition &= ",1"
		sCondition &= " from " & fn_TBName("Department", "")
		sCondition &= " where Code<>'' "

		sCondition &= " UNION ALL "
		sCondition &= "select distinct 'W'"
		sCondition &= ",Code"
		sCondition &= ",Name"
		sCondition &= ",N''"
		sCondition &= ",1"
		sCondition &= ",1"
		sCondition &= " from " & fn_TBName("Customer", "")
		sCondition &= " where Code<>'' "

		sCondition &= " UNION ALL "
		sCondition &= "select distinct 'W'"
		sCondition &= ",Code"
		sCondition &= ",Name"
		sCondition &= ",N''"
		sCondition &= ",1"
		sCondition &= ",1"
		sCondition &= " from " & fn_TBName("Vendor", "")
		sCondition &= " where Code<>'' "


		sCondition &= " order by 1,2"
		If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client _
				, sCondition, pAvi, False, 1, "") = False Then Exit Function

		If pAvi.xStoped Then Exit Function
		pAvi.xAddStep()
		OnTranProject = True
	End Function
	''' <summary>
	''' Per account it writes: code, name, the first character of the code, direction (1 for DR, -1
	''' otherwise), and how many of DepHistory and CVHistory mention it (0 to 2). Then come the D
	''' and W flags, the parent, the level and a leaf flag.
	''' </summary>
	Private Function OnTranAccount() As Boolean
		Dim sCondition As String = ""

		OnTranAccount = False   ''设置过程为错误处理

		sCondition = "Select  b.Code"
		sCondition &= " ,b.Name"
		sCondition &= " ,LEFT(b.Code,1)"
		sCondition &= " ,CASE WHEN b.DrCr='DR' THEN 1 ELSE -1 END"
		sCondition &= " ,(SELECT COUNT(DISTINCT ACCCODE) FROM " & fn_TBName("DepHistory", "") & " WHERE ACCCODE=Code)+"
		sCondition &= " (SELECT COUNT(DISTINCT ACCCODE) FROM " & fn_TBName("CVHistory", "") & " WHERE ACCCODE=Code) s "
		sCondition &= " ,CASE WHEN (SELECT COUNT(DISTINCT ACCCODE) FROM " & fn_TBName("DepHistory", "") & "  WHERE ACCCODE=Code)=1 THEN 'D' ELSE NULL END "
		sCondition &= " ,CASE WHEN (SELECT COUNT(DISTINCT ACCCODE) FROM " & fn_TBName("CVHistory", "") & "  WHERE ACCCODE=Code)=1 THEN 'W' ELSE NULL END "
		' A parent is any shorter code that prefixes b.Code, and MAX picks the longest. With 1001,
		' 100101 and 10010101, the parent of 10010101 is 100101, its level is 3 and its leaf flag
		' is 1; 1001 has no parent, level 1 and leaf flag 0.
		sCondition &= ",(SELECT max(Code) as pcode FROM " & fn_TBName("Account", "") & " where  b.Code like Code +'%' and b.Code>Code )"
		sCondition &= ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  as jc  FROM " & fn_TBName("Account", "") & " where  b.Code like Code +'%' and b.Code>Code )"
		sCondition &= ",(SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("Account", "") & " where  Code like b.Code +'%' and Code>b.Code )"
		sCondition &= " FROM " & fn_TBName("Account b", "")
		sCondition &= " order by 1 "
		If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client _
		, sCondition, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

		If pAvi.xStoped Then Exit Function
		pAvi.xAddStep()

		OnTranAccount = True
	End Function
	''' <summary>
	''' When OnIsZZGLBal holds, one export runs per period with an empty condition, and True is
	''' passed for every period after BegPeriod. Otherwise opening balances are built from audited
	''' amounts in CurYear for periods before BegPeriod: per account, per account and department,
	''' and per account and customer/vendor.
	''' </summary>
	Private Function OnTranGLBal() As Boolean
		Dim sCondition As String = ""
		OnTranGLBal = False   ''设置过程为错误处理

		If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
			For i As Integer = BegPeriod To EndPeriod
				If mExportClass.xExport_ToFile(sExportPath _
					, clsExportTran.eExportFileType.iExportGLBal _
					, mFormInfo.MyP8Client, sCondition, pAvi, i > BegPeriod, 1, "") = False _
					Then Exit Function
				If pAvi.xStoped Then Exit Function
			Next
			pAvi.xAddStep()
		Else
			sCondition = " Select  a.AccCode"
			sCondition &= " ,NULL"
			sCondition &= " ,NULL"
			' Debit minus credit, with the sign flipped for non-DR accounts: Dr 500 and Cr 200
			' give 300 on a DR account and -300 on a CR account.
			sCondition &= " ,SUM(a.DrAuditedBC-a.CrAuditedBC)*CASE WHEN b.DrCr='DR' THEN 1 ELSE -1 END"
			sCondition &= " ,0"
			sCondition &= "  FROM  " & fn_TBName("AccHistory a", "")
			sCondition &= " LEFT JOIN  " & fn_TBName("Account b", "")
			sCondition &= " ON a.AccCode=b.Code"
			sCondition &= " WHERE a.Year= " & CurYear
			sCondition &= "  AND a.PeriodNum<  " & BegPeriod
			sCondition &= "  GROUP BY a.AccCode,b.DrCr"
			sCondition &= " UNION ALL"
			sCondition &= " Select  a.AccCode"
			sCondition &= " ,a.DepCode"
			sCondition &= " ,NULL"
			sCondition &= " ,SUM(a.DrAuditedBC-a.CrAuditedBC)*CASE WHEN b.DrCr='DR' THEN 1 ELSE -1 END"
			sCondition &= " ,0"
			sCondition &= "  FROM  " & fn_TBName("DepHistory a", "")
			sCondition &= " LEFT JOIN  " & fn_TBName("Account b", "")
			sCondition &= " ON a.AccCode=b.Code"
			sCondition &= " WHERE a.Year= " & CurYear
			sCondition &= "  AND a.PeriodNum<  " & BegPeriod
			sCondition &= "  GROUP BY a.AccCode,b.DrCr,a.DepCode"
			sCondition &= " UNION ALL"

			sCondition &= " Select  a.AccCode"
			sCondition &= " ,a.CVCode"
			sCondition &= " ,NULL"
			sCondition &= " ,SUM(a.DrAuditedBC-a.CrAuditedBC)*CASE WHEN b.DrCr='DR' THEN 1 ELSE -1 END"
			sCondition &= " ,0"
			sCondition &= "  FROM  " & fn_TBName("CVHistory a", "")
			sCondition &= " LEFT JOIN  " & fn_TBName("Account b", "")
			sCondition &= " ON a.AccCode=b.Code"
			sCondition &= " WHERE a.Year= " & CurYear
			sCondition &= "  AND a.PeriodNum<  " & BegPeriod
			sCondition &= "  GROUP BY a.AccCode,b.DrCr,a.CVCode"

			sCondition &= " ORDER BY 1,2"
			If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal _
			, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

			If pAvi.xStoped Then Exit Function
			pAvi.xAddStep()
		End If

		OnTranGLBal = True
	End Function
	''' <summary>
	''' Voucher lines for valid entries of CurYear, months BegPeriod to EndPeriod. The month is the
	''' period and the journal description is the voucher type; amount and quantity are split into
	''' debit and credit by DrCr. Output is sorted by month, type, number, then date.
	''' </summary>
	Private Function OnTranGLVoucher() As Boolean
		Dim sCondition As String = ""
		OnTranGLVoucher = False   ''设置过程为错误处理

		sCondition = " select ''"
		sCondition &= " , GL.TrxnDate "
		sCondition &= " , month(GL.TrxnDate)"
		sCondition &= " , TY.Description"
		sCondition &= " , GL.TrxnNo"
		sCondition &= " , 0"
		sCondition &= " , GL.AccCode"
		sCondition &= " , DP.DepCode "
		sCondition &= " , GL.CVcode "
		sCondition &= " , GL.Particulars"
		sCondition &= " , case when GL.DrCr='DR' then GL.AmountBC else 0 end jfje"
		sCondition &= " , case when GL.DrCr='CR' then GL.AmountBC else 0 end  dffe"
		sCondition &= " , case when GL.DrCr='DR' then GL.Qty else 0 end jfsl"
		sCondition &= " , case when GL.DrCr='CR' then GL.Qty else 0 end dfsl"
		sCondition &= " , '' "
		sCondition &= "  FROM " & fn_TBName("GLtrxnDtl GL ", "")
		sCondition &= "  LEFT JOIN " & fn_TBName("JrnlCode TY ", "")
		sCondition &= "  ON GL.JrnlCode=TY.Code"
		' The department detail is matched on number, line, journal, account and amount, so lines
		' without a match get a NULL DepCode.
		sCondition &= "  LEFT JOIN " & fn_TBName("TrxnDepDtl DP ", "")
		sCondition &= "  ON GL.TrxnNo=DP.TrxnNo"
		sCondition &= "  AND  GL.LineId=DP.TrxnLineId"
		sCondition &= "  AND  GL.JrnlCode=DP.JrnlCode"
		sCondition &= "  AND  GL.AccCode=DP.AccCode"
		sCondition &= "  AND GL.AmountBC=DP.AmountBC"
		sCondition &= "  WHERE   YEAR(GL.TrxnDate) = " & CurYear
		sCondition &= "  AND month(GL.TrxnDate) Between " & BegPeriod & " and " & EndPeriod
		sCondition &= "  AND GL.IsValid=1 "
		sCondition &= " order by 3,4,5,2"

		If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher _
			, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
		If pAvi.xStoped Then Exit Function
		pAvi.xAddStep()
		OnTranGLVoucher = True
	End Function
	''' <summary>
	''' True when the numeric value of the type is in the list of selected export file types.
	''' </summary>
	Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
		CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
	End Function

	'创建服务器连接-查询语句，加入必要的数据库定义
	Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
		sTableName = Trim(sTableName)
		Dim sDBTableName As String = ""
		If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
			sDBTableName = sTableName
		ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
			sDBTableName = sTableName
		ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
			sDBTableName = mDBName & "." & sTableName
		ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
			sDBTableName = sTableName
		End If
		If sAliasName <> "" Then sDBTableName &= " " & sAliasName

		Return sDBTableName
	End Function



End Class
