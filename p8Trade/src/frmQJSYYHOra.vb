' Browses the accounting data on a database server as a tree of database, group, business unit and
' accounting book, and exports the checked books' periods, auxiliary types and items, accounts,
' balances and vouchers to files through mExportClass. OnLoadTree fills the tree by setting
' mDBName, m_PK_Group, m_PK_Corp and m_Corp_Code before each nested loader runs, because the
' loaders read those fields. Clicking a book stores its row in vAcct and fills the year and period
' lists. OnTranProc starts a worker that calls iniTranPar for each checked book. iniTranPar copies
' the row's keys into fields before MyBase.OnTranBatch, and OnMyTranProc's export steps query with
' those fields through mFormInfo.MyP8Client.
Imports System.Text.RegularExpressions
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.clsDataTable
Imports CommLib.clsComm
Imports SysProg.SysProgress
Imports CommLib.clsFile
Imports CommLib.ModPub
Public Class frmQJSYYHOra
#Region "定义自己的成员变量"
    ''' <summary>
    ''' Holds the settings handed to the base form in OnP8Start. Its MyP8Client is the one query
    ''' client used by the loaders and export steps here, and its ConnectionString is reassigned
    ''' before queries against a different database.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the database in mDBName. OnLoadGroup, OnLoadCorp, OnLoadYear and
    ''' iniTranPar rebuild it from either the server field or the IP, instance and port fields.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name of the current node. fn_TBName uses it as the Oracle table prefix, and
    ''' OnLoadGroup and OnLoadCorp return Nothing while it is empty.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Group key that OnLoadCorp and OnLoadAcct filter on. OnLoadTree sets it per group node, and
    ''' OnLoadYear and iniTranPar reload it from vAcct column 5.
    ''' </summary>
    Private m_PK_Group As String = ""
    ''' <summary>
    ''' During tree loading this is the business unit's PK_CORP. After OnLoadYear or iniTranPar it
    ''' holds vAcct column 7 (pk_relorg), which the item and voucher type filters use.
    ''' </summary>
    Private m_PK_Corp As String = ""     '选择的公司
    ''' <summary>
    ''' Business unit code. OnLoadAcct also accepts books whose code starts with it.
    ''' </summary>
    Private m_Corp_Code As String = ""   '选择公司Code
    Private sCompanyCode As String = ""
    Private m_PK_AccChart As String = ""
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Key of the selected accounting book, taken from vAcct column 2. The opening-balance and
    ''' voucher queries filter on it.
    ''' </summary>
    Private m_PK_Org_AccountingBook As String = ""   '核算帐簿
    Private m_PK_Standardcurr As String   '本位币
    ''' <summary>
    ''' Period scheme key from vAcct column 10. OnLoadYear and OnLoadPeriod filter bd_accperiod and
    ''' bd_accperiodmonth by it.
    ''' </summary>
    Private m_PK_AccPeriodScheme As String    '帐簿期间方案
    Private m_PK_SetofBook As String   '帐套
    ''' <summary>
    ''' Row of the selected book from OnLoadAcct, read by index in select order: 0 CODE, 1 NAME, 2
    ''' pk_accountingbook, 3 CODE|NAME, 4 pk_curraccchart, 5 pk_group, 6 pk_org, 7 pk_relorg, 8
    ''' pk_standardcurr, 9 pk_setofbook, 10 pk_accperiodscheme. Reordering the select in OnLoadAcct
    ''' shifts every index.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress helper created in OnTranProc. The export steps set tips and add steps on it, and
    ''' they check its Stoped flag after each file.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    Private m_dbArr() As ArrayList = Nothing           '多帐套同时导入，存放帐套共公有的期间
    ''' <summary>
    ''' Copied from the base form in OnMyTranProc and also set by OnLoadPeriod. The balance and
    ''' voucher queries format this year as four digits and the periods as two.
    ''' </summary>
    Private CurYear As Integer                         '当年
    Private BegPeriod As Integer                       '开始期间
    Private EndPeriod As Integer                       '截止期间
    Private m_DataBaseType As eDataBaseType
    Private iExportInfo As ArrayList    '导出信息
    ''' <summary>
    ''' Number of auxiliary columns, set to 5 before the exports. OnTranAccount and OnTranGLBal loop
    ''' up to it and pass it to xExport_ToFile, so it has to match the five fixed auxiliary codes.
    ''' </summary>
    Private iMaxProjectCount As Integer    '最大辅助项数
    ''' <summary>
    ''' Class-level counter shared by the loops in OnTranAccount and OnTranGLBal; OnLoadTree
    ''' declares its own local i.
    ''' </summary>
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    Private TmpData As DataTable
    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private m_PK_StartAccPeriod As String
    Private m_StartAccYear As String
    Private sBD_Accsubj As String
#End Region
    Public Sub New()
        InitializeComponent()
    End Sub
#Region "基础方法"
    ''' <summary>
    ''' Configures the base form: which database types may be chosen, collection from a database,
    ''' the financial export info, and Oracle as the default type. The configured mFormInfo reaches
    ''' the base form only in the second call.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Sybase, CommLib.DBExpand.eDataBaseType.eDB_DB2}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' 设置窗体初始值
    '''   参数 StartPara：格式：P8启动时，传入的多个初始值123|2009-1-1
    ''' </summary>
    ''' <param name="StartPara">传递时间参数</param>
    ''' <returns>True:打开窗体，会自动执行查询；False:只打开窗体</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    ''' <summary>
    ''' 查询 
    ''' 查询时，会根据各控件，查询各行数据，以类似Datatable形式返回
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Rebuilds the tree four levels deep: database names from OnLoadDB, then each database's
    ''' groups, each group's business units and each unit's accounting books. A level with no rows
    ''' skips to the next item of the level above through the labels libDB, libGroup and libCorp.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim mTable_Acct As DataTable
        Dim mTable_Corp As DataTable
        Dim TmpData As DataTable
        Dim Tmp As ArrayList
        Dim iNode As TreeNode, iNode1 As TreeNode, iNode2 As TreeNode, jnode As TreeNode
        Dim i As Integer, k As Integer, j As Integer, q As Integer

        ' Any error jumps to L1, which ends quietly and leaves the tree as far as it was built.
        On Error GoTo L1

        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()

        ' OnLoadDB returns a list whose first item is the table of database names. When it returns
        ' an empty list, Item(0) raises and the handler ends the load.
        Tmp = OnLoadDB()                            '加载数据库名称
        TmpData = Tmp.Item(0)

        If TmpData.Rows.Count = 0 Then Exit Sub
        For i = 0 To TmpData.Rows.Count - 1
            jnode = New TreeNode
            jnode.Text = TmpData.Rows(i).Item(0)
            jnode.Tag = TmpData.Rows(i).Item(0)
            TVItems.Nodes.Add(jnode)          '加入节点
            ' Set before OnLoadGroup, which builds its connection and table names from mDBName.
            Me.mDBName = TmpData.Rows(i).Item(0)

            Dim TmpTable_Group As DataTable
            TmpTable_Group = OnLoadGroup()
            If IsNothing(TmpTable_Group) OrElse TmpTable_Group.Rows.Count = 0 Then
                GoTo libDB

            End If

            For k = 0 To TmpTable_Group.Rows.Count - 1
                iNode = New TreeNode
                iNode.Text = TmpTable_Group.Rows(k).Item(3)
                iNode.Tag = TmpTable_Group.Rows(k).Item(2)
                jnode.Nodes.Add(iNode)          '加入节点
                ' OnLoadCorp filters by this key, so it must be set before the call below.
                m_PK_Group = TmpTable_Group.Rows(k).Item(2)


                mTable_Corp = OnLoadCorp()                  '加载核算主体

                If IsNothing(mTable_Corp) OrElse mTable_Corp.Rows.Count = 0 Then GoTo libGroup


                For q = 0 To mTable_Corp.Rows.Count - 1
                    iNode1 = New TreeNode
                    iNode1.Text = mTable_Corp.Rows(q).Item(3)
                    iNode1.Tag = mTable_Corp.Rows(q).Item(2) 'CORP
                    iNode.Nodes.Add(iNode1)          '加入节点
                    ' OnLoadAcct reads both values: the unit key and the code prefix of this unit.
                    m_PK_Corp = mTable_Corp.Rows(q).Item(2)
                    m_Corp_Code = mTable_Corp.Rows(q).Item(0)


                    mTable_Acct = OnLoadAcct()                  '加载科目

                    If IsNothing(mTable_Acct) OrElse mTable_Acct.Rows.Count = 0 Then GoTo libCorp
                    mTable_Acct.TableName = "AcctData"


                    For j = 0 To mTable_Acct.Rows.Count - 1
                        iNode2 = New TreeNode
                        ' Leaf text is CODE|NAME, for example 0101|Main book. OnLoadTreeItem and
                        ' iniTranPar split on | to build the company name.
                        iNode2.Text = mTable_Acct.Rows(j).Item(0) & "|" & mTable_Acct.Rows(j).Item(1)
                        ' A DataRow tag is what marks a node as a book. OnLoadTreeItem,
                        ' GetTranTable and GetNode test the tag's type, and vAcct is read from it.
                        iNode2.Tag = mTable_Acct.Rows(j)
                        iNode1.Nodes.Add(iNode2)
                    Next j


' Reached when a unit has no books, so the loop moves on to the next business unit.
libCorp:
                Next q

libGroup:
            Next k
libDB:
        Next i
        OnSelectFristAcct(TVItems)                         '恢复字体颜色
        Exit Sub
L1:
    End Sub

    ''' <summary>
    ''' Acts only on book nodes; database, group and unit nodes carry string tags and fall to the
    ''' empty Else.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0

        If e.Tag.GetType Is GetType(DataRow) Then
            Me.vAcct = e.Tag
            m_PK_Corp = e.Parent.Parent.Tag
            ' A book node's third ancestor is the database node.
            mDBName = e.Parent.Parent.Parent.Text
            ' Joins the unit text and book text and keeps the part after | on each side. For
            ' example, 01|Alpha and 0101|Main book give 01|Alpha_0101|Main book, which splits to
            ' Alpha_Main book.
            sCompanyName = e.Parent.Text & "_" & e.Text
            If InStr(sCompanyName, "|") > 0 Then
                sCompanyName = Trim(Split(Trim(Split(sCompanyName, "_")(0)), "|")(1)) & "_" & Trim(Split(Trim(Split(sCompanyName, "_")(1)), "|")(1))
            Else
                sCompanyName = Trim(sCompanyName)
            End If
            ' OnLoadYear reads vAcct and sets the period scheme key, and OnLoadPeriod then filters
            ' by that key, so this order is needed.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If

        Exit Sub

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Sub

    ''' <summary>
    ''' Connects to the master database on the chosen server and asks xSQL_FindDB for the databases,
    ''' passing ORG_CORP. OnLoadTree reads item 0 of the result as the table of names.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        Dim arrData As New ArrayList
        Dim sConn As String
        On Error GoTo L0
        ' Presets the result to the still-empty list, so an early exit or the error handler
        ' returns it. arrData is reassigned later, and only the Return passes on the new list.
        OnLoadDB = arrData

        ' Nothing is loaded until a server name or an IP is entered.
        If cobServer.Text = "" And txtIP.Text = "" Then Exit Function
        ' bolConWithServer picks the named server in cobServer; otherwise IP, instance and port
        ' build the connection.
        If bolConWithServer = True Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        arrData = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ORG_CORP", 0)
        If arrData.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        End If

        Return arrData

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' Returns the groups of mDBName as CODE, NAME, PK_GROUP and CODE|NAME, ordered by code. It
    ''' returns Nothing when the name is empty, when there are no rows or when a query fails.
    ''' </summary>
    Private Function OnLoadGroup() As DataTable
        Dim mTable_Group As DataTable = Nothing
        Dim mSql As String

        On Error GoTo L0
        If Me.mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' Keeps the connection string and the database name joined by ||, e.g. the connection
        ' followed by ||ACC, in m_GetTableConn.
        m_GetTableConn = m_sConn & "||" & Me.mDBName

        mSql = "select CODE"
        mSql = mSql & " ,NAME"
        mSql = mSql & " ,PK_GROUP"
        ' Oracle and DB2 concatenate with ||, the other types with +, so the fourth column becomes
        ' e.g. 01|Alpha either way.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_DB2 Then
            mSql = mSql & " ,CODE || '|' || NAME"
        Else
            mSql = mSql & " ,CODE + '|' + NAME"
        End If
        mSql = mSql & " from " & fn_TBName("ORG_GROUP")
        mSql = mSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSql
        mTable_Group = mFormInfo.MyP8Client.GetDataTable()


        ' An empty result gives Nothing, which is why the callers test IsNothing before Rows.
        If IsNothing(mTable_Group) OrElse mTable_Group.Rows.Count = 0 Then Exit Function

        Return mTable_Group

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' Returns the business units of m_PK_Group with the same four columns as OnLoadGroup.
    ''' OnLoadTree reads column 0 as the unit code and column 2 as its key.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        Dim mTable_Corp As DataTable = Nothing
        Dim mSql As String

        On Error GoTo L0
        If Me.mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        m_GetTableConn = m_sConn & "||" & Me.mDBName

        mSql = "select CODE"
        mSql = mSql & " ,NAME"
        mSql = mSql & " ,PK_CORP"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_DB2 Then
            mSql = mSql & " ,CODE || '|' || NAME"
        Else
            mSql = mSql & " ,CODE + '|' + NAME"
        End If
        mSql = mSql & " from " & fn_TBName("org_orgs")
        mSql = mSql & " where PK_GROUP = '" & m_PK_Group & "'"
        mSql = mSql & " and ISBUSINESSUNIT='Y'"
        mSql = mSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSql
        mTable_Corp = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mTable_Corp) OrElse mTable_Corp.Rows.Count = 0 Then Exit Function
        Return mTable_Corp

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' Qualifies a table name for the current database type. Oracle prefixes mDBName as the schema,
    ''' while Access, SQL Server and DB2 use the bare name. An alias is appended after a space, e.g.
    ''' mDBName ACC, ORG_GROUP and alias A give ACC.ORG_GROUP A.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        Dim sFullName As String = ""

        If m_DataBaseType = eDataBaseType.eDB_Access Then
            sFullName = sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            sFullName = sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sFullName = Me.mDBName & "." & sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
            sFullName = sTableName

        End If

        If sAliasName <> "" Then
            sFullName = sFullName & " " & sAliasName
        End If

        Return sFullName
    End Function

    ''' <summary>
    ''' Returns the accounting books for the current group and unit, joined to their set of books
    ''' for currency and period scheme, and its column order defines the vAcct indices. It runs on
    ''' whatever connection MyP8Client holds, which OnLoadCorp set just before in OnLoadTree.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim mTable_Acct As DataTable = Nothing
        Dim mSql As String

        On Error GoTo L0
        If Me.m_PK_Corp = "" Then Exit Function

        mSql = "select A.CODE"
        mSql = mSql & " ,A.NAME"
        mSql = mSql & " ,A.pk_accountingbook"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_DB2 Then
            mSql = mSql & " ,A.CODE || '|' || A.NAME "
        Else
            mSql = mSql & " ,A.CODE  + '|' +  A.NAME "
        End If
        mSql = mSql & " ,a.pk_curraccchart"
        mSql = mSql & " ,A.pk_group"
        mSql = mSql & " ,A.pk_org"
        mSql = mSql & " ,A.pk_relorg"
        mSql = mSql & " ,B.pk_standardcurr "
        mSql = mSql & " ,A.pk_setofbook "
        mSql = mSql & " ,B.pk_accperiodscheme "

        mSql = mSql & " from " & fn_TBName("org_accountingbook", "A")
        mSql = mSql & " , " & fn_TBName("org_setofbook", "B")
        mSql = mSql & " WHERE A.pk_setofbook=B.pk_setofbook "
        mSql = mSql & " AND A.PK_Group='" & m_PK_Group & "'"
        ' A book matches either by related org key or by code prefix, e.g. unit code 01 matches
        ' book codes 01 and 0101.
        mSql = mSql & " AND (A.pk_relorg ='" & m_PK_Corp & "' or a.code like '" & m_Corp_Code & "%')"
        mSql = mSql & " ORDER BY 1"
        mFormInfo.MyP8Client.CommandText = mSql
        mTable_Acct = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mTable_Acct) OrElse mTable_Acct.Rows.Count = 0 Then Exit Function

        Return mTable_Acct

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' Fills the year range for the selected book. It copies the keys from vAcct into the fields,
    ''' then reads the first and last period year of the book's scheme and passes them to the base
    ''' form.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iEYear As Integer
        Dim iSYear As Integer
        Dim mTable As DataTable = Nothing

        On Error GoTo L0

        MyBase.OnLoadYear(0, 0)

        '获取起止年度

        Dim mSQL As String = ""
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' Points the shared client at the book's database before the query below.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Hands the company name built in OnLoadTreeItem to the base form.
        MyBase.sCompanyName = sCompanyName

        m_PK_Group = Me.vAcct(5).ToString()
        m_PK_Corp = Me.vAcct(7).ToString()
        m_PK_Org_AccountingBook = Me.vAcct(2).ToString()
        m_PK_AccChart = Me.vAcct(4).ToString()
        m_PK_Standardcurr = Me.vAcct(8).ToString()
        m_PK_SetofBook = Me.vAcct(9).ToString()
        m_PK_AccPeriodScheme = Me.vAcct(10).ToString()

        ' The aggregates without GROUP BY yield a single row, so that row holds both the minimum
        ' and the maximum year.
        mSQL = "select distinct min(periodyear),max(periodyear) "
        mSQL = mSQL & " from " & fn_TBName("bd_accperiod")
        mSQL = mSQL & " where pk_accperiodscheme='" & m_PK_AccPeriodScheme & "'"
        mSQL = mSQL & " Order by 1"

        mFormInfo.MyP8Client.CommandText = mSQL
        mTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mTable) OrElse mTable.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Else
            iSYear = mTable.Rows(0).Item(0)
            iEYear = mTable.Rows(mTable.Rows.Count - 1).Item(1)
        End If

        ' When no row is found the years stay 0, and the base form gets 0, 0.
        MyBase.OnLoadYear(iSYear, iEYear)

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function

    ''' <summary>
    ''' Lists the months of CurYear in the book's period scheme and hands them to the base form as
    ''' the enabled periods.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        Dim iYear As Integer
        Dim mTable As DataTable = Nothing
        Dim arrEnablePeriod As New ArrayList

        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)
        ' Takes the start year chosen on the base form as CurYear.
        CurYear = mFormInfo.iBegYear
        Dim mSQL As String = "select distinct accperiodmth "
        mSQL = mSQL & " from " & fn_TBName("bd_accperiodmonth")
        mSQL = mSQL & " where pk_accperiodscheme='" & m_PK_AccPeriodScheme & "' "
        ' String.Format receives the year as its format string, so the year's digits become the
        ' prefix: 2023 gives YEARMTH like '2023%'.
        mSQL = mSQL & " and YEARMTH like '" & String.Format(CurYear, "0000") & "%'"
        mSQL = mSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = mSQL
        mTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mTable) OrElse mTable.Rows.Count = 0 Then
            ' When no months are found, Nothing is passed to the base form instead of an empty
            ' list.
            arrEnablePeriod = Nothing
        Else

            For iYear = 0 To mTable.Rows.Count - 1
                arrEnablePeriod.Add(mTable.Rows(iYear).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrEnablePeriod)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
    End Function
#End Region
    ''' <summary>
    ''' Ignores the passed list and hands the base form the texts collected from the checked books
    ''' in the tree instead.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        GetTranTable(Me.TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub
    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf with a DataRow tag adds the text of its node
    ''' two levels up, once per book, so several books under one node add that text several times;
    ''' other nodes are searched further.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim subNode As TreeNode
        For Each subNode In e.Nodes
            If subNode.Checked = True AndAlso subNode.Nodes.Count = 0 AndAlso subNode.Tag.GetType Is GetType(DataRow) Then  '选中

                TmpdbArr.Add(subNode.Parent.Parent.Text)
            Else
                GetTranTable(subNode, TmpdbArr)
            End If
        Next
    End Function

#Region "数据导出"
    ''' <summary>
    ''' Recursively exports each checked book leaf in tree order by calling iniTranPar for it. The
    ''' result is True only when such a leaf sits directly under e, because the results of the
    ''' recursive calls are not combined.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim bolCheck As Boolean = False
        Dim subNode As TreeNode
        For Each subNode In e.Nodes
            If subNode.Checked = True AndAlso subNode.Nodes.Count = 0 AndAlso subNode.Tag.GetType Is GetType(DataRow) Then  '选中
                bolCheck = True
                iniTranPar(subNode)

            Else
                GetNode(subNode)

            End If
        Next
        Return bolCheck
    End Function

    '初始变量
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = e.Parent.Parent.Parent.Text

        MyBase.sCompanyName = vAcct(1).ToString()

        m_PK_Group = vAcct(5).ToString()
        m_PK_Corp = vAcct(7).ToString()
        m_PK_Org_AccountingBook = vAcct(2).ToString()
        m_PK_AccChart = vAcct(4).ToString()
        m_PK_Standardcurr = vAcct(8).ToString()
        m_PK_SetofBook = vAcct(9).ToString()
        m_PK_AccPeriodScheme = vAcct(10).ToString()
        ' Builds the company name as in OnLoadTreeItem, keeping the text after | of both the unit
        ' and the book.
        sCompanyName = e.Parent.Text & "_" & e.Text
        If InStr(sCompanyName, "|") > 0 Then
            sCompanyName = Trim(Split(Trim(Split(sCompanyName, "_")(0)), "|")(1)) & "_" & Trim(Split(Trim(Split(sCompanyName, "_")(1)), "|")(1))
        Else
            sCompanyName = Trim(sCompanyName)
        End If
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' The export steps query through MyP8Client, so it is pointed at this book's database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Starts the export. Once OnCheckInput passes, it disables the export controls, sets up the
    ''' background helper with WorkProc and CompleteProc, and starts it. The controls come back in
    ''' CompleteProc.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        MyBase.EnableTranStatus(False)


        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc              '初始业务线程
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)

        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' Runs on the worker and walks the tree through GetNode. An exception's message is put in
    ''' e.Result for CompleteProc, and the progress display is disposed whether or not the walk
    ''' failed.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Try

            GetNode(TVItems)

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Re-enables the controls on completion. A non-empty Result is an error message from WorkProc
    ''' and is shown instead of calling OnTranBatchOK.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' True when the numeric value of the file type, taken with Val, is in the list of file types
    ''' chosen on the base form.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Runs the export for the current book. It copies year, period range, export path and info
    ''' from the base form, writes the main definition file, then writes each chosen file type in a
    ''' fixed order: period, auxiliary types, auxiliary items, accounts, balances and vouchers.
    ''' OnExportOK is called only when every chosen step succeeds; an error before that is logged
    ''' through xWriteLogs and the function returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1


        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod     '开始期间
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' The balance and voucher exports always carry the five fixed auxiliary columns.
        iMaxProjectCount = 5
        OnMyTranProc = False

        '创建主文件
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3. If the main
        ' file fails, nothing else is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then

            Exit Function
        End If
        TranPgr.AddStep()

        ' The file steps run only when the financial info is selected; without it, only the main
        ' file is written before OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '导出期间文件
            If CheckExportFile(eExportFileType.iExportPeriod) Then      '期间
                TranPgr.SetTipText("正在导出期间文件...")
                ' Each step also returns False when the user stopped the progress, so a stop takes
                ' the same exit as a failure.
                If OnTranPeriod() = False Then GoTo libExit
            End If

            If CheckExportFile(eExportFileType.iExportProjectType) Then   '核算项目类型
                TranPgr.SetTipText("正在导出核算项目类型...")
                If OnTranProjectType() = False Then GoTo libExit
            End If

            If CheckExportFile(eExportFileType.iExportProject) Then       '核算项目
                TranPgr.SetTipText("正在导出核算项目...")
                If OnTranProject() = False Then GoTo libExit
            End If


            If CheckExportFile(eExportFileType.iExportAccount) Then   '科目信息
                TranPgr.SetTipText("正在导出科目信息...")
                If OnTranAccount() = False Then GoTo libExit
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then    '期初、余额
                TranPgr.SetTipText("正在导出科余额...")
                If OnTranGLBal() = False Then GoTo libExit
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then   '财务凭证
                TranPgr.SetTipText("正在导出凭证...")

                If OnTranGLVoucher() = False Then GoTo libExit
            End If
        End If

        OnMyTranProc = True
' Any failed step jumps here and skips the steps after it; the export is then not finished and
' False is returned.
libExit:
        If OnMyTranProc = False Then Exit Function

        mExportClass.OnExportOK()
        Return True
L1:
        xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    '期间
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then
            Exit Function              '导期间文件
        Else
            If TranPgr.Stoped = True Then Exit Function         '停止导出
            TranPgr.AddStep()
        End If

        OnTranPeriod = True
    End Function
    '导项目类型
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        sSql = ""
        ' Oracle needs a FROM clause, so the constants are selected from dual; the types in the
        ' last branch select them with no FROM.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sSql = "select 'Dept','部门' from dual" '部门
            sSql = sSql & " Union select 'WBKS','外部客商' from dual "
            sSql = sSql & " Union select 'NBKS','内部客商' from dual "
            sSql = sSql & " Union select 'KH','客户' from dual "
            sSql = sSql & " Union select 'GYS','供应商' from dual "
        ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
            sSql = "select distinct 'Dept','部门' from " & fn_TBName("ORG_DEPT")  '部门
            sSql = sSql & " Union select distinct 'WBKS','外部客商' from " & fn_TBName("BD_CUST_SUPPLIER")
            sSql = sSql & " Union select distinct 'NBKS','内部客商' from " & fn_TBName("BD_CUST_SUPPLIER")
            sSql = sSql & " Union select distinct 'KH','客户' from " & fn_TBName("BD_CUSTOMER")
            sSql = sSql & " Union select distinct 'GYS','供应商' from " & fn_TBName("BD_SUPPLIER")
        Else
            sSql = "select 'Dept','部门' "  '部门
            sSql = sSql & " Union select 'WBKS','外部客商' "
            sSql = sSql & " Union select 'NBKS','内部客商' "
            sSql = sSql & " Union select 'KH','客户' "
            sSql = sSql & " Union select 'GYS','供应商' "
        End If

        ' UNION removes duplicates, and ORDER BY 1 sorts by the type code.
        sSql = sSql & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") = False Then
            Exit Function
        Else
            If TranPgr.Stoped = True Then Exit Function         '停止导出
            TranPgr.AddStep()
        End If

        OnTranProjectType = True
    End Function

    '核算项目基础档案导出
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        ' iMaxProjectCount is also set in OnMyTranProc. OnTranAccount, OnTranGLBal and
        ' OnTranGLVoucher build their auxiliary columns from it. The value 5 matches the five
        ' fixed types Dept, WBKS, NBKS, KH and GYS.
        iMaxProjectCount = 5

        sSql = ""
        sSql = "Select 'Dept' as xType,CODE As Xmdm,NAME As Xmmc,'' as sjdm,1 as jc,1 as sfmx "   '部门
        sSql = sSql & " From " & fn_TBName("ORG_DEPT")
        sSql = sSql & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & m_PK_Corp & "'))"
        sSql = sSql & " union "
        ' WBKS and NBKS read BD_CUST_SUPPLIER with the same filter, so each of its rows appears
        ' under both tags.
        sSql = sSql & " Select 'WBKS',CODE As Xmdm,NAME As Xmmc,'',1,1" '外部客商
        sSql = sSql & " From " & fn_TBName("BD_CUST_SUPPLIER")
        sSql = sSql & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & m_PK_Corp & "'))"
        sSql = sSql & " union "
        sSql = sSql & " Select 'NBKS',CODE As Xmdm,NAME As Xmmc,'',1,1" '内部客商
        sSql = sSql & " From " & fn_TBName("BD_CUST_SUPPLIER")
        sSql = sSql & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & m_PK_Corp & "'))"
        sSql = sSql & " union "
        sSql = sSql & " Select 'KH',CODE As Xmdm,NAME As Xmmc,'',1,1" '客户
        sSql = sSql & " From " & fn_TBName("BD_CUSTOMER")
        sSql = sSql & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & m_PK_Corp & "'))"
        sSql = sSql & " union "
        sSql = sSql & " Select 'GYS',CODE As Xmdm,NAME As Xmmc,'',1,1" '供应商
        sSql = sSql & " From " & fn_TBName("BD_SUPPLIER")
        sSql = sSql & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & m_PK_Corp & "'))"
        ' Sorted by type and then by item code; UNION drops rows that repeat in full.
        sSql = sSql & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") = False Then
            Exit Function
        Else
            If TranPgr.Stoped = True Then Exit Function         '停止导出
            TranPgr.AddStep()
        End If

        OnTranProject = True
    End Function

    '自定义导出
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        Dim stype As String = ""
        Dim stypeCode As String = ""

        '100102 科目档案
        '科目编码,科目名称,科目性质,科目方向,辅助项1是否录入,,辅助项1,,辅助项2是否录入,辅助项2,辅助项3是否录入,辅助项3,,辅助项4是否录入,辅助项4,,辅助项5是否录入,辅助项5,,辅助项上级科目，科目级次，是否末级

        sSql = ""
        '科目编码
        sSql = "Select B.CODE As Kmdm "
        '科目名称
        sSql = sSql & ",a.NAME As Kmmc"
        '科目性质
        sSql = sSql & " ," & xSQL_SubString(m_DataBaseType, "B.Code", 1, 1) & " as Kmxz"
        '科目方向
        sSql = sSql & " ,case when B.balanorient = 0 then 1 else -1 end as Kmfx"
        '辅助项1是否录入
        sSql = sSql & " ,case when E01.Code is null or E01.Code='' then 0 else 1 end "
        ' Adds one 0/1 term per further join, so the column counts how many of E01 to E05 matched,
        ' e.g. only E01 matching gives 1.
        For i = 2 To iMaxProjectCount
            sSql = sSql & " + case when E" & Format(i, "00") & ".Code is null Or E" & Format(i, "00") & ".Code ='' then 0 else 1 end "
        Next
        ' Index i pairs alias E0i with a type tag: 1 Dept, 2 WBKS, 3 NBKS, 4 KH, 5 GYS. The join
        ' loop below uses the same pairing, so both loops must stay in step.
        For i = 1 To iMaxProjectCount
            Select Case i
                Case 1
                    stypeCode = "Dept"
                Case 2
                    stypeCode = "WBKS"
                Case 3
                    stypeCode = "NBKS"
                Case 4
                    stypeCode = "KH"
                Case 5
                    stypeCode = "GYS"
            End Select

            ' Outputs the type tag when join E0i matched, and an empty string otherwise.
            sSql = sSql & " ,case when E" & Format(i, "00") & ".code is null or E" & Format(i, "00") & ".Code='' then '' else '" & stypeCode & "' end"
        Next
        '辅助项上级科目
        sSql = sSql & ",(SELECT MAX(m.code)"
        ' The parent is the greatest BD_ACCOUNT code that is a shorter prefix of the account code.
        ' A prefix sorts before any longer code it starts, so MAX picks the longest one, e.g.
        ' 100201 with 10 and 1002 present gives 1002.
        sSql = sSql & " FROM " & fn_TBName("BD_ACCOUNT", "m")
        sSql = sSql & " WHERE b.code LIKE m.code ||'%' AND length(m.code) < length(b.code)) AS parent"

        '科目级次
        sSql = sSql & " ,B.ACCLEV  "
        '是否末级
        sSql = sSql & " ,case when A.ENDFLAG='Y' then 1 else 0 end  "

        ' A is the chart's account row and B the account itself. The conditions on B in WHERE drop
        ' chart rows that find no account.
        sSql = sSql & " From " & fn_TBName("BD_ACCASOA", "A")  '科目
        sSql = sSql & " Left Join " & fn_TBName("BD_ACCOUNT", "B")  '科目种类
        sSql = sSql & " On A.PK_ACCOUNT=B.PK_ACCOUNT "

        '辅助项1
        sSql = sSql & " Left Join " & fn_TBName("Bd_ACCASS", "D")
        ' Only the auxiliary assignment with Id 1 is joined, so every E alias looks at that one
        ' assignment's entity.
        sSql = sSql & " on A.PK_ACCASOA = D.pk_accasoa AND D.Id=1"
        For i = 1 To iMaxProjectCount
            Select Case i
                Case 1
                    ' Case 1 formats as 0001; the other cases give their code literal directly.
                    stype = Format(i, "0000")
                    stypeCode = "Dept"
                Case 2
                    stype = "0004"
                    stypeCode = "WBKS"
                Case 3
                    stype = "0005"
                    stypeCode = "NBKS"
                Case 4
                    stype = "0012"
                    stypeCode = "KH"
                Case 5
                    stype = "0013"
                    stypeCode = "GYS"
            End Select

            sSql = sSql & " Left Join " & fn_TBName("BD_ACCASSITEM", "E" & Format(i, "00"))
            sSql = sSql & " on D.Pk_Entity = E" & Format(i, "00") & ".pk_accassitem "
            ' Each alias matches only when the assignment's item carries the code chosen for its
            ' index.
            sSql = sSql & " and E" & Format(i, "00") & ".Code = '" & stype & "'"
        Next

        sSql = sSql & " Where B.ENABLESTATE='2'"
        ' Single quotes in the chart key are doubled before the key goes into the SQL text.
        sSql = sSql & " And A.PK_ACCCHART='" & Replace(Convert.ToString(m_PK_AccChart), "'", "''") & "'"
        sSql = sSql & " Order By B.CODE"

        ' Uses the iExportAccount2 layout and passes iMaxProjectCount as the auxiliary column
        ' count.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function

        Else
            If TranPgr.Stoped = True Then Exit Function         '停止导出
            TranPgr.AddStep()
        End If

        OnTranAccount = True
    End Function

    '期初、余额
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then        '直接期初余额

            ' Builds one query per period from BegPeriod to EndPeriod. The inner union gives an
            ' opening row and movement rows per subject, and the outer query sums both into one
            ' row per subject and period.
            For i = BegPeriod To EndPeriod
                sSql = "SELECT subjcode"
                sSql = sSql & ",qj "
                sSql = sSql & " ,sum(qcje)"
                sSql = sSql & " ,sum(qcsl)"
                sSql = sSql & " ,sum(jf)"
                sSql = sSql & " ,sum(df)"
                sSql = sSql & " ,sum(jfsl)"
                sSql = sSql & " ,sum(dfsl)"
                sSql = sSql & " from ("

                '期初
                sSql = sSql & "SELECT p.subjcode"
                ' The loop value is written into the SQL as the qj column, e.g. period 4 gives 4
                ' qj.
                sSql = sSql & "," & i & " qj "
                '期初金额
                sSql = sSql & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) qcje"
                '期初数量
                sSql = sSql & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) qcsl"
                sSql = sSql & " ,0 jf"
                sSql = sSql & " ,0 df"
                sSql = sSql & " ,0 jfsl"
                sSql = sSql & " ,0 dfsl"

                sSql = sSql & " FROM " & fn_TBName("gl_balance", "b")
                sSql = sSql & " ," & fn_TBName("bd_accsubj", "a")
                sSql = sSql & " ," & fn_TBName("bd_accsubj", "p")
                sSql = sSql & " where a.PK_CORP = '" & m_PK_Corp & "'"
                sSql = sSql & " and p.PK_CORP = a.PK_CORP"
                sSql = sSql & " and b.PK_CORP = a.PK_CORP"
                sSql = sSql & " and a.pk_accsubj = b.pk_accsubj"
                ' The prefix match differs per dialect: Access uses +, Oracle uses ||, and DB2
                ' compares a leading substring.
                If m_DataBaseType = eDataBaseType.eDB_Access Then
                    sSql = sSql & " and a.subjcode Like p.subjcode + '%'"
                ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
                    sSql = sSql & " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
                    sSql = sSql & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If

                ' Year and period are compared as text: 2023 with "0000" gives '2023', and period
                ' 4 with "00" gives '04'.
                sSql = sSql & " and b.year = '" & Format(CurYear, "0000") & "'"
                sSql = sSql & " and b.period = '" & Format(i, "00") & "'"
                sSql = sSql & " and (b.dr = 0 or b.dr is null)"
                ' Grouping by p rolls every child into each subject whose code prefixes it, e.g.
                ' 100201 counts toward both 1002 and 100201. The sign keeps debit minus credit
                ' when balanorient is 1 and negates it otherwise.
                sSql = sSql & " group by p.pk_accsubj,p.subjcode,p.balanorient"
                sSql = sSql & vbCrLf & " UNION ALL " & vbCrLf
                '本期发生

                sSql = sSql & " SELECT p.subjcode"
                sSql = sSql & "," & i & " qj "
                sSql = sSql & " ,0 qcje"
                sSql = sSql & " ,0 qcsl"
                ' Movement rows carry the raw debit and credit amounts and quantities of each
                ' balance row, and the outer group adds them up.
                sSql = sSql & " ,b.localdebitamount jf"
                sSql = sSql & " ,b.localcreditamount df"
                sSql = sSql & " ,b.debitquantity jfsl"
                sSql = sSql & " ,b.creditquantity dfsl"
                sSql = sSql & " FROM " & fn_TBName("gl_balance", "b")
                sSql = sSql & " ," & fn_TBName("bd_accsubj", "a")
                sSql = sSql & " ," & fn_TBName("bd_accsubj", "p")
                sSql = sSql & " where a.PK_CORP = '" & m_PK_Corp & "'"
                sSql = sSql & " and p.PK_CORP = a.PK_CORP"
                sSql = sSql & " and b.PK_CORP = a.PK_CORP"
                sSql = sSql & " and a.pk_accsubj = b.pk_accsubj"
                If m_DataBaseType = eDataBaseType.eDB_Access Then
                    sSql = sSql & " and a.subjcode Like p.subjcode + '%'"
                ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
                    sSql = sSql & " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
                    sSql = sSql & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If

                sSql = sSql & " and b.year = '" & Format(CurYear, "0000") & "'"
                sSql = sSql & " and b.period = '" & Format(i, "00") & "'"
                sSql = sSql & " and (b.dr = 0 or b.dr is null)"
                sSql = sSql & " ) a"
                sSql = sSql & " group by subjcode,qj"
                sSql = sSql & " order by 1,2"

                ' The first period creates the file and later periods append to it through the
                ' True argument, e.g. for periods 3 to 5, period 3 is written fresh and 4 and 5
                ' are appended. Each period adds a progress step.
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") = False Then
                        Exit Function
                    Else
                        If TranPgr.Stoped = True Then Exit Function         '停止导出
                        TranPgr.AddStep()
                    End If
                Else
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, True, 1, "") = False Then
                        Exit Function
                    Else
                        If TranPgr.Stoped = True Then Exit Function         '停止导出
                        TranPgr.AddStep()
                    End If
                End If

            Next

        Else    '余额表要生成期初余额

            sSql = ""
            ' When the start is period 1, opening balances come only from the rows of period '00'.
            If BegPeriod = 1 Then
                sSql = "Select C.CODE" '科目代码
                ' Emits iMaxProjectCount NULLs so that this subject total has the same columns as
                ' the auxiliary select below with its five codes; UNION ALL needs equal column
                ' counts.
                For i = 1 To iMaxProjectCount
                    sSql = sSql & ",NULL"  '辅助项目
                Next

                ' balanorient '1' negates debit minus credit, and any other value keeps it.
                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"   '科目期初金额
                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"  '科目期初数量

                sSql = sSql & " From " & fn_TBName("GL_BALANCE", "A")
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sSql = sSql & " Where (A.PK_ACCOUNTINGBOOK='" & m_PK_Org_AccountingBook & "') And (A.YEAR='" & CurYear & "') And (A.PERIOD='00')"
                sSql = sSql & " GROUP BY C.CODE,C.balanorient"
                sSql = sSql & " union all "
                sSql = sSql & " Select C.CODE"   '科目代码
                sSql = sSql & " ,E.CODE" '部门代码
                sSql = sSql & " ,G.CODE" '客商
                sSql = sSql & " ,H.CODE" '客商
                sSql = sSql & " ,J.CODE"  '客户
                sSql = sSql & " ,K.CODE" '供应商


                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"   '科目期初金额
                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"  '科目期初数量
                sSql = sSql & " From " & fn_TBName("GL_BALANCE", "A")
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"


                ' GL_DOCFREE1 resolves the balance's ASSID to item keys: f1 to department, f4 and
                ' f5 to customer-supplier, f12 to customer and f13 to supplier.
                sSql = sSql & " Left Join " & fn_TBName("GL_DOCFREE1", "D") & " On A.ASSID=D.ASSID"
                sSql = sSql & " left join " & fn_TBName("ORG_DEPT", "E") & " On D.f1 = E.Pk_Dept "
                sSql = sSql & " left join " & fn_TBName("BD_CUST_SUPPLIER", "G") & " on D.f4 = G.Pk_Cust_Sup"
                sSql = sSql & " left join " & fn_TBName("BD_CUST_SUPPLIER", "H") & " on D.F5 = h.pk_cust_sup"
                sSql = sSql & " left join " & fn_TBName("BD_CUSTOMER", "J") & " on d.f12 = j.pk_customer"
                sSql = sSql & " left join " & fn_TBName("BD_SUPPLIER", "K") & " on d.f13= K.Pk_Supplier"


                sSql = sSql & " Where (A.PK_ACCOUNTINGBOOK='" & m_PK_Org_AccountingBook & "')"
                sSql = sSql & " And (A.YEAR='" & CurYear & "')"
                sSql = sSql & " And (A.PERIOD='00')"
                ' Only rows with at least one auxiliary code go into this part; the subject totals
                ' come from the first select.
                sSql = sSql & " And (E.CODE is not null "
                sSql = sSql & " or G.CODE is not null "
                sSql = sSql & " or H.CODE is not null "
                sSql = sSql & " or J.CODE is not null "
                sSql = sSql & " or K.CODE is not null )"

                sSql = sSql & " group by C.CODE,C.balanorient,E.Code,G.CODE,H.CODE,J.CODE,K.CODE"
                ' Sorted by account code, then by the five auxiliary codes, then by amount.
                sSql = sSql & " order by 1,2,3,4,5,6,7"
            Else
                sSql = "Select C.CODE"
                For i = 1 To iMaxProjectCount
                    sSql = sSql & ",NULL"
                Next

                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
                sSql = sSql & " From " & fn_TBName("GL_BALANCE", "A")
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sSql = sSql & " Where (A.PK_ACCOUNTINGBOOK='" & m_PK_Org_AccountingBook & "') And (A.YEAR='" & CurYear & "') And (A.PERIOD='00')"
                sSql = sSql & " GROUP BY C.CODE,C.balanorient"
                sSql = sSql & " union all "
                sSql = sSql & " Select C.CODE"
                sSql = sSql & " ,E.CODE" '部门代码
                sSql = sSql & " ,G.CODE" '客商
                sSql = sSql & " ,H.CODE" '客商
                sSql = sSql & " ,J.CODE"  '客户
                sSql = sSql & " ,K.CODE" '供应商
                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"   '科目期初金额
                sSql = sSql & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"   '科目期初数量

                sSql = sSql & " From " & fn_TBName("GL_BALANCE", "A")
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sSql = sSql & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sSql = sSql & " Left Join " & fn_TBName("GL_DOCFREE1", "D") & " On A.ASSID=D.ASSID"
                sSql = sSql & " left join " & fn_TBName("ORG_DEPT", "E") & " On D.f1 = E.Pk_Dept "
                sSql = sSql & " left join " & fn_TBName("BD_CUST_SUPPLIER", "G") & " on D.f4 = G.Pk_Cust_Sup"
                sSql = sSql & " left join " & fn_TBName("BD_CUST_SUPPLIER", "H") & " on D.F5 = h.pk_cust_sup"
                sSql = sSql & " left join " & fn_TBName("BD_CUSTOMER", "J") & " on d.f12 = j.pk_customer"
                sSql = sSql & " left join " & fn_TBName("BD_SUPPLIER", "K") & " on d.f13= K.Pk_Supplier"


                sSql = sSql & " Where (A.PK_ACCOUNTINGBOOK='" & m_PK_Org_AccountingBook & "')"
                sSql = sSql & " And (A.YEAR='" & CurYear & "')"
                ' Two-digit formatting makes the text comparison follow period order, e.g.
                ' BegPeriod 4 gives PERIOD < '04', which covers '00' to '03'.
                sSql = sSql & " And (A.PERIOD < '" & Format(BegPeriod, "00") & "')"

                sSql = sSql & " And (E.CODE is not null "
                sSql = sSql & " or G.CODE is not null "
                sSql = sSql & " or H.CODE is not null "
                sSql = sSql & " or J.CODE is not null "
                sSql = sSql & " or K.CODE is not null )"
                sSql = sSql & " group by C.CODE,C.balanorient,E.Code,G.CODE,H.CODE,J.CODE,K.CODE"
                sSql = sSql & " order by 1,2,3,4,5,6,7"
            End If


            ' This mode writes the file once, with iMaxProjectCount auxiliary columns.
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") = False Then
                Exit Function

            Else
                If TranPgr.Stoped = True Then Exit Function         '停止导出
                TranPgr.AddStep()
            End If

        End If

        OnTranGLBal = True
    End Function

    '凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        sSql = ""

        ' Selects one row per voucher detail line for the book, year and period range. The columns
        ' are a NULL placeholder, then date, period, voucher type name, number, attachments,
        ' account code, the five auxiliary codes, explanation, amounts, quantities and maker.
        sSql = "SELECT NULL"                        '凭证号
        sSql = sSql & " ,voucher.prepareddate"      '制单日期
        sSql = sSql & " ,voucher.period"            '制单期间
        sSql = sSql & " ,vouType.Name as vouType"   '凭证类别
        sSql = sSql & " ,voucher.NUM"               '凭证号
        sSql = sSql & " ,voucher.attachment"        '附件张数
        sSql = sSql & " ,detail.ACCOUNTCODE"        '科目代码
        sSql = sSql & " ,E.CODE"                    '部门
        sSql = sSql & " ,G.CODE"                    '客商
        sSql = sSql & " ,H.CODE"                   '客商
        sSql = sSql & " ,J.CODE"                   '客户
        sSql = sSql & " ,K.CODE"                   '供应商
        sSql = sSql & " ,detail.explanation"        '摘要
        sSql = sSql & " ,detail.localdebitamount"   '借方金额
        sSql = sSql & " ,detail.localcreditamount"  '贷方金额
        sSql = sSql & " ,detail.debitquantity"      '借方数量
        sSql = sSql & " ,detail.creditquantity"     '贷方数量
        sSql = sSql & " ,voucher.billmaker"         '制单人

        sSql = sSql & " From " & fn_TBName("gl_voucher", "voucher")     '凭证表
        ' Detail lines join on the voucher key, and their auxiliary keys resolve through
        ' GL_DOCFREE1 the same way as in the balance export.
        sSql = sSql & " Left Join " & fn_TBName("gl_detail", "detail") & " On voucher.pk_voucher=detail.pk_voucher" '核算项
        sSql = sSql & " Left Join " & fn_TBName("GL_DOCFREE1", "Free") & " On detail.Assid=Free.Assid"
        sSql = sSql & " Left Join " & fn_TBName("bd_vouchertype", "vouType") & " on voucher.pk_vouchertype = vouType.Pk_Vouchertype"
        ' The voucher type joins only when it belongs to the fixed org key in the filter or to
        ' m_PK_Corp; otherwise vouType.Name is null.
        sSql = sSql & " and ((vouType.PK_ORG='GLOBLE00000000000000') Or (vouType.PK_ORG='" & m_PK_Corp & "'))"


        '================ 辅助核算 ==============================
        sSql = sSql & " left join " & fn_TBName("ORG_DEPT", "E") & " On Free.f1 = E.Pk_Dept "
        sSql = sSql & " left join " & fn_TBName("BD_CUST_SUPPLIER", "G") & " on Free.f4 = G.Pk_Cust_Sup"
        sSql = sSql & " left join " & fn_TBName("BD_CUST_SUPPLIER", "H") & " on Free.F5 = h.pk_cust_sup"
        sSql = sSql & " left join " & fn_TBName("BD_CUSTOMER", "J") & " on Free.f12 = j.pk_customer"
        sSql = sSql & " left join " & fn_TBName("BD_SUPPLIER", "K") & " on Free.f13= K.Pk_Supplier"




        sSql = sSql & " Where (voucher.PK_ACCOUNTINGBOOK='" & m_PK_Org_AccountingBook & "')"
        sSql = sSql & " And (voucher.year='" & CurYear & "')"
        sSql = sSql & " And (voucher.discardflag <> 'Y' )"
        sSql = sSql & " And (voucher.dr = 0 )"
        ' Periods are formatted to two digits for the text BETWEEN, e.g. 3 to 5 gives '03' and
        ' '05'.
        sSql = sSql & " And (voucher.period between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "' )"
        ' This detail condition sits in WHERE, so vouchers without a matching detail row are
        ' dropped even though the join is a left join.
        sSql = sSql & " And (detail.dr = 0 )"

        ' Ordered by period, voucher type name, number and then date.
        sSql = sSql & " Order By 3,4,5,2"

        ' Passes iMaxProjectCount, which matches the five auxiliary code columns selected above.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function

        Else
            If TranPgr.Stoped = True Then Exit Function         '停止导出
            TranPgr.AddStep()
        End If

        OnTranGLVoucher = True
    End Function
#End Region
End Class
