' Exports general-ledger data from a SQL Server accounting database into export files, working
' through the base P8 form and its export class. The form lists candidate account databases on the
' server as tree nodes. These are databases named with an ACC_ prefix, or any non-system database
' holding a 科目库 table, and each node's Tag is a row of account info. Selecting a node points
' m_sConn and the shared client at that database and loads its years and periods. On transfer,
' OnTranProc walks the checked nodes and repoints the connection for each before handing off to
' the base batch routine; OnMyTranProc then writes the definition file and runs the period, item
' type, item, account, balance and voucher steps in that order, each only when its file type is
' selected. Every step builds a SQL string, passes it with the shared client to xExport_ToFile,
' and ends the whole run if the export fails or the progress dialog reports a stop.
Imports System.Data.SqlClient
Imports CommLib.DBExpand
Imports CommLib
Imports SysProg

Public Class LedgerExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Filled in OnP8Start and OnAutoSearch, supplies iBegYear to OnLoadPeriod, and owns the shared
    ''' client MyP8Client, whose connection string each query here resets before use.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm                         '程序窗体信息类，用于设置软件初始化时所选择的服务器类型等

    Private m_sFile As String = ""                             '记录mdb文件的地址
    ''' <summary>
    ''' Row from the AcctData table built by OnLoadAcct or OnLoadAcctMore; item 2 is its Database
    ''' column, which OnLoadTreeItem and iniTranPar read to build m_sConn.
    ''' </summary>
    Private vAcct As DataRow                                    '记录选择的帐套
    ''' <summary>
    ''' Created in OnTranProc and used by every OnTran* step to show tips, add steps and report a
    ''' stop, so those steps need OnTranProc to have run first.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Int32
    Private lDays As Int32

    ''' <summary>
    ''' These start from the globals when the form is built, but OnMyTranProc reads the globals
    ''' again before exporting, and OnLoadPeriod replaces CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Int32 = iCurYear                                 '当前操作年份
    Private BegPeriod As Int32 = iBegPeriod                             '期初期间
    Private EndPeriod As Int32 = iEndPeriod                             '期末期间
    ''' <summary>
    ''' Replaced by mFormInfo.eDataBaseType in OnLoadTree; written into each account row's DBType
    ''' and used by GetSQLValues and N2Z.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer     '记录数据库类型，默认为SQL Server

    Private iExportInfo As ArrayList = mArrExportInfo                           '记录要导出的模块信息，默认根据主界面上所选择的模块进行导入

    ''' <summary>
    ''' Kept at 3 because the balance query pads its first two UNION ALL branches with this many
    ''' NULL columns to line up with the 部门编号, 项目编号 and 单位编号 columns of its last branch.
    ''' </summary>
    Private iMaxProjectCount As Int32                           '最多可以设置的项目数
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Points at the selected account database rather than master; set by OnLoadTreeItem and
    ''' iniTranPar and read by OnLoadYear, OnLoadPeriod and fn_Option.
    ''' </summary>
    Private m_sConn As String                                   '存储数据库连接串
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    Private BZ As String = ""

    Private wsFile As String = ""
    Private mSystemPath As String                               '存储系统路径，用于获取部分系统内置信息，后面如果要加密必须加密软件及系统内置信息文件
    Private sID As String = ""
    Private BeginUseDate As String = ""

    ''' <summary>
    ''' The base is called once with Nothing and again after mFormInfo is filled, so its final call
    ''' sees a database collect type, only the finance export module and only SQL Server as database
    ''' type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Returns an empty list when no uninstall entry matches the pattern. Otherwise it returns one
    ''' Hashtable holding the entry's DisplayName as sName and the connection string saved under the
    ''' current user's VB settings key as sPara, both passed through OnlyText.
    ''' </summary>
    Public Overloads Overrides Function OnP8Search() As ArrayList
        Dim hTb As Hashtable = New Hashtable
        Dim arrData As ArrayList = New ArrayList
        Dim sName As String = ""
        Dim sPara As String = ""

        sName = clsComm.xGetUninstall("灵狐2000总帐*")
        If sName <> "" Then
            sName = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_Local_Machine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))
            sPara = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKey_Current_User, "Software\VB and VBA Program Settings\KEENFOX\总帐", "数据库连接串", ""))

            hTb.Add("sName", sName)
            hTb.Add("sPara", sPara)
            arrData.Add(hTb)

        End If

        Return arrData
    End Function


    ''' <summary>
    ''' Parses a string such as Data Source=srv;User ID=u;Password=p into mFormInfo's server, user
    ''' and password. Keys are matched exactly as written, so unknown keys or keys with surrounding
    ''' spaces are skipped, and only the text between the first and second '=' becomes the value.
    ''' Any non-empty input returns True unless an error, such as a matched key with no '=', jumps
    ''' to MErr, leaving False.
    ''' </summary>
    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo MErr
        Dim sList2 As Object
        Dim sSplit As Object
        Dim MyI As Int16
        OnAutoSearch = False

        If StartPara <> "" Then
            sList2 = Split(StartPara, ";")
            For MyI = LBound(sList2) To UBound(sList2)
                sSplit = Split(CStr(sList2(MyI)), "=")
                Select Case sSplit(0)
                    Case "Data Source"
                        mFormInfo.AcctServer = sSplit(1)                '获取客户端名称
                    Case "User ID"
                        mFormInfo.AcctUid = sSplit(1)                   '获取用户名
                    Case "Password"
                        mFormInfo.AcctPwd = sSplit(1)                   '获取密码
                End Select
            Next

            OnAutoSearch = True
        End If

MErr:
    End Function

    ''' <summary>
    ''' Connects to master, by server name or by IP, instance and port depending on
    ''' bolConWithServer. It lists databases whose name starts with ACC_ in any letter case;
    ''' ACC_Demo at result index 0 becomes ZtBh 001, ZtName Demo, Database ACC_Demo and DispName
    ''' 001|Demo. ZtBh follows the query row index, so a skipped blank name leaves a gap. On no rows
    ''' or an error it returns an empty table with no columns, which gives an empty tree.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo MErr
        Dim dSource As DataTable = New DataTable
        Dim dResult As DataTable = dSource
        Dim hConn As String = ""
        Dim sSQL As String = ""
        Dim vData As DataTable
        Dim vResult As DataTable
        Dim vRow As DataRow

        If bolConWithServer = True Then
            hConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            hConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        sSQL = "SELECT name n1"
        ' Dropping the four-character prefix yields the name stored in ZtName.
        sSQL = sSQL & ",right(name,len(name)-4) n2"
        sSQL = sSQL & " FROM sysdatabases "
        sSQL = sSQL & " where upper(left(name,4)) = 'ACC_'"
        sSQL = sSQL & " ORDER BY 1"


        mFormInfo.MyP8Client.ConnectionString = hConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()

        vResult = New DataTable
        vResult.TableName = "AcctData"
        vResult.Columns.Add("ZtBh")
        vResult.Columns.Add("ZtName")
        vResult.Columns.Add("Database")
        vResult.Columns.Add("ServerName")
        vResult.Columns.Add("DBType")
        vResult.Columns("DBType").DataType = GetType(eDataBaseType)
        vResult.Columns.Add("DispName")

        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            MsgBox("灵狐2000财务软件系统帐套信息丢失!", vbInformation)
            Return dResult
        End If

        Dim i As Int32

        For i = 0 To vData.Rows.Count - 1
            If clsComm.xFormat(vData.Rows(i).Item(0)) <> "" Then
                vRow = vResult.NewRow()
                vRow.Item("ZtBh") = Format(i + 1, "000")
                vRow.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(1))
                vRow.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(0))
                vRow.Item("ServerName") = Me.cobServer.Text
                vRow.Item("DBType") = m_DataBaseType
                vRow.Item("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(vData.Rows(i).Item(1))
                vResult.Rows.Add(vRow)

            End If
        Next i

        Return vResult
MErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dResult
    End Function
    ''' <summary>
    ''' Finds account databases without a name prefix: it lists every database except the excluded
    ''' system and sample names, then checks each one for a user table named 科目库. ZtName and
    ''' Database are both the database name, so DispName reads like 001|MyDb. Unlike OnLoadAcct, an
    ''' empty result at either stage returns Nothing after the message, and OnLoadTree then adds no
    ''' nodes.
    ''' </summary>
    Function OnLoadAcctMore() As DataTable
        On Error GoTo MErr
        Dim dSource As DataTable = Nothing
        Dim dResult As DataTable = dSource
        Dim hConn As String = ""
        Dim sSQL As String = ""
        Dim vData As DataTable = Nothing
        Dim vData1 As DataTable = Nothing
        Dim vResult As DataTable

        Dim vRow As DataRow

        If bolConWithServer = True Then
            hConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            hConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = hConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData1 = mFormInfo.MyP8Client.GetDataTable()

        sSQL = ""
        If IsNothing(vData1) = False AndAlso vData1.Rows.Count <> 0 Then
        Else
            MsgBox("灵狐2000财务软件帐套信息!", vbInformation)
            Exit Function
        End If

        ' One UNION ALL branch per database returns that database's name only if its sysobjects
        ' lists 科目库 as a user table, so databases without it add no row. Quotes are doubled for
        ' the string literals and ] is doubled inside the bracketed three-part name.
        For i As Int32 = 0 To vData1.Rows.Count - 1
            If sSQL <> "" Then sSQL = sSQL & vbCrLf & " union all "
            sSQL = sSQL & " select '" & Replace(clsComm.xFormat(vData1.Rows(i).Item(0)), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(vData1.Rows(i).Item(0)), "'", "''") & "' n2"
            sSQL = sSQL & " from [" & Replace(clsComm.xFormat(vData1.Rows(i).Item(0)), "]", "]]") & "].dbo.sysobjects "
            sSQL = sSQL & " where name ='科目库' and type ='U'"
        Next i

        If sSQL <> "" Then
            sSQL = sSQL & " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = hConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()

        vResult = New DataTable
        vResult.TableName = "AcctData"
        vResult.Columns.Add("ZtBh")
        vResult.Columns.Add("ZtName")
        vResult.Columns.Add("Database")
        vResult.Columns.Add("ServerName")
        vResult.Columns.Add("DBType")
        vResult.Columns("DBType").DataType = GetType(eDataBaseType)
        vResult.Columns.Add("DispName")

        If IsNothing(vData) = False AndAlso vData.Rows.Count <> 0 Then
        Else
            MsgBox("灵狐2000财务软件帐套信息!", vbInformation)
            Exit Function
        End If


        For i As Int32 = 0 To vData.Rows.Count - 1
            If clsComm.xFormat(vData.Rows(i).Item(0)) <> "" Then

                vRow = vResult.NewRow()

                vRow.Item("ZtBh") = Format(i + 1, "000")
                vRow.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(0))
                vRow.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(0))
                vRow.Item("ServerName") = Me.cobServer.Text
                vRow.Item("DBType") = m_DataBaseType
                vRow.Item("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(vData.Rows(i).Item(0))
                vResult.Rows.Add(vRow)

            End If
        Next i


        Return vResult

MErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dResult

    End Function


    ''' <summary>
    ''' Ignores its arguments and reads the distinct voucher years through m_sConn; because they are
    ''' sorted ascending, the first row is the earliest year and the last row the latest. The base
    ''' gets 0,0 before the query and then the found range, which stays 0,0 when no vouchers exist.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Int32, ByVal iEndYear As Int32) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo MErr

        Dim MyI As Int32
        Dim iCBegYear As Int32
        Dim iCEndYear As Int32
        Dim sSQL As String = ""

        sSQL = "select distinct year(凭证日期) "
        sSQL = sSQL & " FROM 凭证库 "
        sSQL = sSQL & " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim aYear As DataTable = mFormInfo.MyP8Client.GetDataTable()


        If IsNothing(aYear) = False AndAlso aYear.Rows.Count <> 0 Then
            iCBegYear = aYear.Rows(0).Item(0)
            iCEndYear = aYear.Rows(aYear.Rows.Count - 1).Item(0)
        Else
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        End If

        MyBase.OnLoadYear(iCBegYear, iCEndYear)

        Exit Function
MErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Sends the base the sorted months that have vouchers in mFormInfo.iBegYear, e.g. {1,2,3} when
    ''' vouchers exist only in those months; with no rows it sends an empty list after the message.
    ''' </summary>
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        On Error GoTo MErr
        MyBase.OnLoadPeriod(Nothing)

        Dim MyI As Int32
        Dim sSQL As String = ""
        Dim vData As DataTable = New DataTable
        Dim avPeriod As ArrayList = New ArrayList
        CurYear = mFormInfo.iBegYear

        sSQL = "select distinct month(凭证日期) "
        sSQL = sSQL & " FROM 凭证库 "
        sSQL = sSQL & " where year(凭证日期)=" & CurYear
        sSQL = sSQL & " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()


        If IsNothing(vData) = False AndAlso vData.Rows.Count <> 0 Then
            For MyI = 0 To vData.Rows.Count - 1
                avPeriod.Add(vData.Rows(MyI).Item(0))
            Next MyI
        Else
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        End If

        MyBase.OnLoadPeriod(avPeriod)
        Exit Function
MErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Picks the loader from m_eLoadType and adds no nodes when it returns Nothing, which includes
    ''' a load type that is neither Acct nor AcctMore. Each row becomes a top-level node showing
    ''' column 5, DispName, and tagged with the row itself; OnLoadTreeItem and GetNode use that tag
    ''' to recognise account nodes.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo OOo
        Dim sField As String

        Call MyBase.OnLoadTree(Nothing)

        Me.m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim vData1 As DataTable
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vData1 = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vData1 = OnLoadAcctMore()
        End If
        If IsNothing(vData1) Then Exit Sub

        For MyIStr As Int32 = 0 To vData1.Rows.Count - 1
            Dim tmpNode As TreeNode = Me.TVItems.Nodes.Add(vData1.Rows(MyIStr).Item(5))
            tmpNode.Tag = vData1.Rows(MyIStr)
        Next MyIStr
        Me.TVItems.ExpandAll()

        Call OnSelectFristAcct(Me.TVItems)

        Exit Sub
OOo:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. The connection to the chosen database is stored in
    ''' m_sConn and on the shared client before years and periods load, because OnLoadYear and
    ''' OnLoadPeriod query through it.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim vClass As String = ""


        If e.Tag.GetType Is GetType(DataRow) Then
            Me.vAcct = e.Tag                                                                    '获取所选择的帐套信息
            mDBName = Me.vAcct.Item(2)

            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' 用户名称 from the database's 基本信息 table wins; when that lookup is empty or fails, the
            ' node text such as 001|Demo is used.
            If fn_Option("用户名称") <> "" Then
                txtCustName.Text = fn_Option("用户名称")
            Else
                txtCustName.Text = e.Text
            End If


            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
        End If

    End Sub

    ''' <summary>
    ''' Takes a TreeView or TreeNode late-bound, since both expose Nodes. Each checked leaf tagged
    ''' with a DataRow is exported through iniTranPar, and every other node is descended into, so
    ''' checked accounts under unchecked parents are still reached. The result is True only when
    ''' such a leaf sits directly under e, because the recursive results are not kept.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean             '利用遍历子节点的方法获取已选中的科目数据

        Dim MyI As Object
        Dim xNode1 As TreeNode

        For Each MyI In e.Nodes
            xNode1 = CType(MyI, TreeNode)
            If xNode1.Checked = True AndAlso xNode1.Nodes.Count = 0 AndAlso xNode1.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(xNode1) '传所选科目节点
            Else
                Call GetNode(xNode1)                                                                        '递归调用，进行循环遍历
            End If
        Next


    End Function
    ''' <summary>
    ''' Runs once per checked account, repointing vAcct, mDBName, m_sConn and the shared client at
    ''' its database. sCompanyName is the text after '|', so 001|Demo gives Demo, while text without
    ''' '|' is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Me.vAcct = e.Tag                                                                    '获取所选择的帐套信息
        Me.mDBName = Me.vAcct.Item(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))                                              '获取所选科目名称
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '调用父类中的检查输入、进度条显示、传递变量至主对话框并进行确认
        OnTranBatch()

    End Function

    ''' <summary>
    ''' Returns early when OnCheckInput fails. Otherwise it builds the progress dialog before any
    ''' export, sizes its steps, exports every checked account through GetNode, and calls
    ''' OnTranBatchOK once after all of them.
    ''' </summary>
    Public Overloads Overrides Function OnTranProc() As Boolean

        If Me.OnCheckInput() = False Then Exit Function
        '实例化clsProgress，本窗体名称为Me
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim dAvi As New p8Form.clsProStep(Me)                  '创建进度条步数计算类，本窗体名称为Me
        pAvi.xSetProgressStep(dAvi.OnGetSetp)                     '设置进度条步数
        Call GetNode(TVItems)
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Reloads year, periods, export path and module list from the globals, so each run uses the
    ''' values current at export time.
    ''' </summary>
    Public Overloads Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        OnMyTranProc = False

        ' The definition file gets EndPeriod - BegPeriod + 1 periods, e.g. 12 for periods 1 to 12;
        ' if writing it fails the run returns False.
        pAvi.xSetTipText("正在创建主文件...")
        '创建基础数据文件
        If Me.mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod) = False Then Exit Function

        pAvi.xAddStep()

        ' The account, balance and voucher queries always carry the three item columns.
        iMaxProjectCount = 3
        '传送系统数据
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            ' The first selected step that fails or is stopped returns False from here, so
            ' OnExportOK is skipped and the later files are not written.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function                           '会计年度
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function                            '核算类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function                                '具体核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function                          '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function                                  '余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function             '凭单
        End If

        '完成导出
        Call Me.mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Writes each 系统日期 period as an integer with its start and end dates. Like every step, it
    ''' returns True only after the export succeeds, no stop is pending and a progress step has been
    ''' added.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = "select convert(int,年月)"                    '期间
        sSQL = sSQL & ",起始日期"                               '启用日期
        sSQL = sSQL & ",终止日期"                               '截至日期
        sSQL = sSQL & " FROM 系统日期"
        sSQL = sSQL & " Order By 1"

        If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, Me.mFormInfo.MyP8Client, sSQL, pAvi, , 1) = False Then Exit Function


        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean                      '核算类别

        Dim sSQL As String = ""
        OnTranProjectType = False
        ' Later steps pass iMaxProjectCount to the exporter as the item column count; it is also
        ' set to 3 in OnMyTranProc, so the count holds when this step is not selected.
        iMaxProjectCount = 3

        ' Three constant rows with no table read; ORDER BY 1 writes them as B, W, X.
        sSQL = "SELECT distinct 'B'"
        sSQL = sSQL & ",'部门核算'"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'X'"
        sSQL = sSQL & ",'项目核算'"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT distinct 'W'"
        sSQL = sSQL & ",'往来单位'"
        sSQL = sSQL & " ORDER BY 1"

        If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sSQL, pAvi, , 1) = False Then Exit Function


        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Writes every department, project and unit under its type code B, X or W, with code and name
    ''' followed by an empty string and two constant 1 columns, sorted by type and then code.
    ''' </summary>
    Private Function OnTranProject() As Boolean

        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = sSQL & " SELECT 'B'"
        sSQL = sSQL & ",部门编号"
        sSQL = sSQL & ",部门名称"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM 部门编号"
        sSQL = sSQL & " union all"

        sSQL = sSQL & " SELECT 'X'"
        sSQL = sSQL & ",项目编号"
        sSQL = sSQL & ",项目名称"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM 项目编号"
        sSQL = sSQL & " union all"

        sSQL = sSQL & " SELECT 'W'"
        sSQL = sSQL & ",单位编号"
        sSQL = sSQL & ",单位名称"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " FROM 单位编号"

        sSQL = sSQL & " order by 1,2"
        If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sSQL, pAvi, , 1) = False Then Exit Function


        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function


    ''' <summary>
    ''' Columns are code, name, first character of the code as class (1001 gives 1), direction 1 for
    ''' 借 and -1 otherwise, and the sum of the three flags as ints, 2 when two are 1. The type
    ''' columns keep fixed slots B, X, W with NULL where unset, so an account flagged for 部门核算 and
    ''' 单位核算 gives B, NULL, W, the same order as the item code columns in the balance and voucher
    ''' queries.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT 科目编号"
        sSQL = sSQL & ",科目名称"
        sSQL = sSQL & ",left(科目编号,1)"
        sSQL = sSQL & ",case when 余额方向='借' then 1 else -1 end"
        sSQL = sSQL & ",convert(int,部门核算) + convert(int,项目核算) + convert(int,单位核算)"
        sSQL = sSQL & ",case when 部门核算>0 then 'B' else NULL end "
        sSQL = sSQL & ",case when 项目核算>0 then 'X' else NULL end "
        sSQL = sSQL & ",case when 单位核算>0 then 'W' else NULL end "
        sSQL = sSQL & " FROM 科目库"
        sSQL = sSQL & " Order By 1"


        If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sSQL, pAvi, , Me.iMaxProjectCount) = False Then Exit Function

        If pAvi.xStoped() = True Then Exit Function

        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' OnIsZZGLBal picks the layout: either one block per period with opening balance, debit and
    ''' credit totals and their quantities, or only BegPeriod's opening balances broken down by item
    ''' codes.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim MyI As Int32
        Dim sSQL As String = ""
        OnTranGLBal = False

        Dim tmIndex As Int32
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' The argument after pAvi is False for the first period and True for each later one;
            ' the progress step is added once after the loop.
            For MyI = BegPeriod To EndPeriod
                ' This branch rolls each summary account (a.标识 = 1) up from every 科目汇总 row whose
                ' code starts with its own, and k gives the detail row's direction, so a detail
                ' opening balance of 100 on the side opposite the summary adds -100.
                sSQL = "SELECT a.科目编号,"
                sSQL = sSQL & MyI
                sSQL = sSQL & ",sum(b.月初余额 * case when a.余额方向=k.余额方向 then 1 else -1 end) "
                sSQL = sSQL & ",sum(b.数量月初余额 * case when a.余额方向=k.余额方向 then 1 else -1 end)"
                sSQL = sSQL & ",sum(b.借方合计)"
                sSQL = sSQL & ",sum(b.贷方合计)"
                sSQL = sSQL & ",sum(b.数量借方合计)"
                sSQL = sSQL & ",sum(b.数量贷方合计)"
                sSQL = sSQL & " from 科目库 a"
                sSQL = sSQL & " ,科目汇总 b"
                sSQL = sSQL & " ,科目库 k"
                sSQL = sSQL & " Where b.科目编号 like a.科目编号+'%'"
                sSQL = sSQL & " and k.科目编号= b.科目编号"
                sSQL = sSQL & " and a.标识 = 1"
                ' CurYear followed by the two-digit period, so period 3 appends 03.
                sSQL = sSQL & " and b.年月 = " & CurYear & Format(MyI, "00")
                sSQL = sSQL & " group by a.科目编号"
                sSQL = sSQL & vbCrLf & " union all " & vbCrLf
                sSQL = sSQL & " SELECT 科目编号,"
                sSQL = sSQL & MyI
                sSQL = sSQL & ",sum(月初余额)"
                sSQL = sSQL & ",sum(数量月初余额)"
                sSQL = sSQL & ",sum(借方合计)"
                sSQL = sSQL & ",sum(贷方合计)"
                sSQL = sSQL & ",sum(数量借方合计)"
                sSQL = sSQL & ",sum(数量贷方合计)"
                sSQL = sSQL & " FROM 科目汇总 "
                sSQL = sSQL & " Where 年月= " & CurYear & Format(MyI, "00")
                sSQL = sSQL & " group by 科目编号"
                sSQL = sSQL & " Order by 1"


                If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, (MyI > BegPeriod), 1) = False Then Exit Function
                If pAvi.xStoped() = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' The NULL count must equal the three item columns of the last branch, or the UNION
            ' ALL branches would not have the same number of columns.
            sSQL = "SELECT a.科目编号"
            For tmIndex = 1 To iMaxProjectCount
                sSQL = sSQL & ",NULL"
            Next tmIndex
            sSQL = sSQL & ",sum(b.月初余额 * case when a.余额方向=k.余额方向 then 1 else -1 end) "
            sSQL = sSQL & ",sum(b.数量月初余额 * case when a.余额方向=k.余额方向 then 1 else -1 end)"
            sSQL = sSQL & " from 科目库 a"
            sSQL = sSQL & " ,科目汇总 b"
            sSQL = sSQL & " ,科目库 k"
            sSQL = sSQL & " Where b.科目编号 like a.科目编号+'%'"
            sSQL = sSQL & " and k.科目编号= b.科目编号"
            sSQL = sSQL & " and a.标识 = 1"
            sSQL = sSQL & " and b.年月 = " & CurYear & Format(Me.BegPeriod, "00")
            sSQL = sSQL & " group by a.科目编号"
            sSQL = sSQL & vbCrLf & " union all " & vbCrLf
            sSQL = sSQL & " SELECT 科目编号"
            For tmIndex = 1 To iMaxProjectCount
                sSQL = sSQL & ",NULL"
            Next tmIndex
            sSQL = sSQL & ",sum(月初余额)"
            sSQL = sSQL & ",sum(数量月初余额)"
            sSQL = sSQL & " FROM 科目汇总 "
            sSQL = sSQL & " Where 年月= " & CurYear & Format(Me.BegPeriod, "00")
            sSQL = sSQL & " group by 科目编号"
            sSQL = sSQL & vbCrLf & " union all " & vbCrLf

            ' Item-level opening balances: one row per account and item code combination with at
            ' least one of the three codes set.
            sSQL = sSQL & " SELECT 科目编号"
            sSQL = sSQL & ",部门编号"
            sSQL = sSQL & ",项目编号"
            sSQL = sSQL & ",单位编号"
            sSQL = sSQL & ",sum(月初余额)"
            sSQL = sSQL & ",sum(数量月初余额)"
            sSQL = sSQL & " FROM 科目汇总"
            sSQL = sSQL & " Where 年月= " & CurYear & Format(Me.BegPeriod, "00")
            sSQL = sSQL & " and( not 部门编号 is null"
            sSQL = sSQL & "   or not 项目编号 is null"
            sSQL = sSQL & "   or not 单位编号 is null)"
            sSQL = sSQL & " group by 科目编号,部门编号,项目编号,单位编号"
            sSQL = sSQL & " ORDER BY 1"
            ' Appends columns 2 to iMaxProjectCount + 1, giving ORDER BY 1,2,3,4 when the count is
            ' 3.
            For tmIndex = 1 To iMaxProjectCount
                sSQL = sSQL & "," & tmIndex + 1
            Next tmIndex
            If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, , Me.iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False


        sSQL = "SELECT NULL"
        sSQL = sSQL & ",凭证日期"
        ' Period number from 年月, so a value ending in 07 gives 7.
        sSQL = sSQL & ",convert(int,年月) % 100"
        sSQL = sSQL & ",凭证类别"
        sSQL = sSQL & ",凭证编号"
        sSQL = sSQL & ",附件"
        sSQL = sSQL & ",科目编号"
        sSQL = sSQL & ",部门编号"
        sSQL = sSQL & ",项目编号"
        sSQL = sSQL & ",单位编号"
        sSQL = sSQL & ",摘要"
        sSQL = sSQL & ",借方金额"
        sSQL = sSQL & ",贷方金额"

        ' Quantity lands in the debit column when 借方金额 is non-zero and in the credit column when
        ' 贷方金额 is non-zero; a line with both at zero gets 0 twice.
        sSQL = sSQL & ",case when 借方金额 <> 0 then 数量 else 0 end"
        sSQL = sSQL & ",case when 贷方金额 <> 0 then 数量 else 0 end"
        sSQL = sSQL & ",制单"
        sSQL = sSQL & " FROM 凭证库 "
        ' Inclusive bounds built from CurYear and two-digit periods, so periods 1 to 3 end in 01
        ' and 03; rows come out by period, voucher type, then number.
        sSQL = sSQL & " Where 年月 Between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"
        sSQL = sSQL & " Order by 3,4,5"

        If Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, pAvi, , Me.iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' OnMyTranProc asks this before each step, checking i against the base's selected list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean             '判断所选择的数据是否需要导入
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' sField goes into the SQL unquoted, so it must be a column name or expression of 基本信息; the
    ''' first value read through m_sConn is returned.
    ''' </summary>
    Private Function fn_Option(ByVal sField As String) As String

        Dim vClass As String = ""
        vClass = "select " & sField
        vClass = vClass & " from 基本信息"

        Return GetSQLValues(Me.m_sConn, vClass)
    End Function
    ''' <summary>
    ''' Uses its own client, leaving the shared one untouched. It returns the value as a string, and
    ''' an empty string when that value is empty or any error occurs.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo MErr

        Dim MyProv As New CommLib.P8Client(Me.m_DataBaseType)
        Dim oRs As Object
        Dim sValue As String = ""

        GetSQLValues = ""

        MyProv.ConnectionString = sConn
        MyProv.CommandText = sSQL
        oRs = MyProv.GetValue()
        sValue = clsComm.xFormat(oRs.ToString, clsComm.iDataFormat.iString)
        If sValue <> "" Then Return sValue
        Exit Function

MErr:
        Exit Function
    End Function
    ''' <summary>
    ''' Builds the database type's null-replacement SQL for sField, with 0 as the default
    ''' replacement.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
