' Builds a tree of ledger books found on a database server and exports the checked books' finance
' and inventory data to files through the base form. OnLoadTree lists each database that holds the
' book tables and nests company, accounting-organisation and book nodes under it; each book node
' keeps its DataRow as Tag. Selecting a book fills the shared connection and key fields, then the
' year and period lists. OnTranProc starts a background walk that, for each checked book in tree
' order, resets those fields and calls OnTranBatch. OnMyTranProc runs the export steps in a fixed
' order, and every step reads the same shared fields.
Imports p8Form
Imports CommLib
Imports SysProg

Public Class frmNCBS

#Region "初始化窗体变量 "

    ''' <summary>
    ''' Settings object handed to the base form. Its MyP8Client is the one query client used by
    ''' every loader and export step, so its ConnectionString must point at the current book's
    ''' database before any of them runs.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm    ' FBase窗体信息
    Private m_vBegDate() As Date               '数据日期范围(Realdate)

    ''' <summary>
    ''' Connection string for the book database in focus. It is rebuilt from the server fields
    ''' whenever mDBName changes, and fn_Execute opens its own client with it, so it must match the
    ''' shared client's connection.
    ''' </summary>
    Private m_sConn As String = ""            '当前数据库连接
    ''' <summary>
    ''' Database name of the node being loaded or exported. fn_TBName uses it as the schema prefix
    ''' on Oracle and the ODBC driver type, and it is the database part of every connection string
    ''' built here.
    ''' </summary>
    Private mDBName As String = ""            '当前帐套数据库名
    Private sCorp As String = ""              '当前公司名称
    ''' <summary>
    ''' Company key. OnLoadTree uses it as a loop cursor. For the selected book it is read from the
    ''' company node's Tag, and it then filters vouchers, inventory ledgers, bills and invoices.
    ''' </summary>
    Private m_PK_Corp As String = ""          '当前公司ID
    ''' <summary>
    ''' Key of the accounting organisation. Taken from the book node's parent Tag; OnLoadYear uses
    ''' it to look up the company name.
    ''' </summary>
    Private m_PK_Glorg As String = ""         '当前核算体系的ID
    Private m_PK_Acct As String = ""          '当前帐套
    ''' <summary>
    ''' Row of the book in focus, with the column layout returned by OnLoadAcct. OnLoadYear and
    ''' iniTranPar copy its items 2 to 7 into the m_PK fields below by index.
    ''' </summary>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Progress and worker helper, created anew on each OnTranProc. Every export step checks its
    ''' Stoped flag and calls AddStep after a finished file.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Private m_dbArr() As Collections.ArrayList = Nothing      '处理的数据库


    ''' <summary>
    ''' Year and period range of one export pass, copied from the base at the start of OnMyTranProc.
    ''' Periods are written into SQL as two-digit text, so 3 becomes '03'.
    ''' </summary>
    Private CurYear As Integer   '当前处理年
    Private BegPeriod As Integer '开始处理期间
    Private EndPeriod As Integer '结束处理期间

    ''' <summary>
    ''' Chooses the SQL dialect. Oracle and the ODBC driver type get schema-qualified names and ||
    ''' concatenation; SQL Server and DB2 get bare names and +.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType   '当前数据库类型

    ''' <summary>
    ''' Export groups chosen by the user. The finance block runs when it holds iExportInfo_Fin, and
    ''' the inventory block runs when it holds iExportInfo_Inv.
    ''' </summary>
    Private iExportInfo As Collections.ArrayList  '选择的导出内容
    ''' <summary>
    ''' Highest auxiliary-item position used by any subject in the view, set by OnTranAccount. The
    ''' balance and voucher queries add one code column per position, so OnTranAccount must run
    ''' first in a pass for the column count to match this book.
    ''' </summary>
    Private iMaxProjectCount As Integer           '最大核算项目类别数

    ''' <summary>
    ''' Form-level counter shared by the loops in OnLoadPeriod, OnTranAccount, OnTranGLBal and
    ''' OnTranGLVoucher, and also appended into their SQL text.
    ''' </summary>
    Dim i As Integer                     '用于检测
    Dim s As String                      '用于检测
    Private sBegPeriod As String         '期初余额起始期间

    '临时数据集合
    Dim TmpData As DataTable
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0     '帐套个数

    '帐套
    Private m_PK_GlorgBook As String   '核算账簿
    Private m_PK_Main_CurrType As String   '记账本位币
    Private m_PK_AccPeriodScheme As String   '会计期间方案
    ''' <summary>
    ''' Key of the month in which the book started. OnLoadPeriod uses it to cut off earlier months
    ''' in the starting year.
    ''' </summary>
    Private m_PK_StartAccPeriod As String   '启用会计期间
    ''' <summary>
    ''' Start year of the book as text (column 7 of the book row). It is the lower bound for the
    ''' years InitPeriodParas finds.
    ''' </summary>
    Private m_StartAccYear As String   '启用会计年份
    Private m_PK_SubjScheme As String   '科目方案
    ''' <summary>
    ''' Name of the temporary subject view created by fn_Get_BD_Accsubj for the current year. It is
    ''' empty when creation failed, and it is dropped when the finance block ends.
    ''' </summary>
    Private sBD_Accsubj As String           '科目操作视图
    ''' <summary>
    ''' Key of the earliest period year at or after the start year, set by InitPeriodParas.
    ''' OnLoadPeriod and OnTranPeriod read months from it.
    ''' </summary>
    Private m_PK_AccPeriod As String   '会计期间

#End Region


    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is first started with Nothing. It is started again with mFormInfo after the
        ' supported database types, collection mode and export groups have been filled in; Oracle
        ' is the preselected type.
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_DB2, DBExpand.eDataBaseType.eDB_ODBC_Drv}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' The body sets nothing, so the Boolean result stays at its default, False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    Public Overrides Function OnP8Search() As Collections.ArrayList
        Return New Collections.ArrayList
    End Function
#Region "加载账套"
    ''' <summary>
    ''' Rebuilds the tree as database, company, accounting organisation, book. Organisations are
    ''' nested by their pk_entityorg column and books by their pk_glorg column, so a row matching no
    ''' parent is not shown. Any error jumps to L1 and leaves the nodes built so far, with no
    ''' message.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L1
        ' Copied first because fn_TBName and every dialect switch read m_DataBaseType, not
        ' mFormInfo.
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim TmpdsAcctHead As DataTable = Nothing
        Dim TmpdsAcctSon As DataTable = Nothing
        Dim TmpdsOrg As DataTable = Nothing
        Dim TmpNodeAcct As TreeNode
        Dim TmpNodeSon As TreeNode
        Dim TmpNodeOrg As TreeNode
        Dim TmpNodeBook As TreeNode

        Dim mdtDB As DataTable = Nothing
        Dim m_dt As DataTable
        Dim ncDB As Collections.ArrayList

        Dim i, j, k, t As Integer

        TVItems.Nodes.Clear()

        ' Element 0 of the list is read as the table of database names. If the list is empty,
        ' indexing it raises an error and control reaches L1 with an empty tree.
        ncDB = OnLoadDB()
        mdtDB = ncDB(0)

        If mdtDB.Rows.Count = 0 Then
            Exit Sub
        End If
        For i = 0 To mdtDB.Rows.Count - 1
            ' One root node per database. Its text is the database name, which later code reads
            ' back through Parent chains.
            TmpNodeAcct = TVItems.Nodes.Add(mdtDB.Rows(i)(0))
            TmpNodeAcct.Tag = mdtDB.Rows(i)(0)
            ' Set before the loaders because OnLoadCorp builds the connection from it and
            ' fn_TBName prefixes tables with it.
            mDBName = mdtDB.Rows(i)(0)

            '获取并保存单位信息
            TmpdsOrg = OnLoadCorp()
            ' A database with no companies, organisations or active books keeps its root node but
            ' gets no children.
            If IsNothing(TmpdsOrg) OrElse TmpdsOrg.Rows.Count = 0 Then
                Continue For
            End If

            TmpdsAcctSon = OnLoadGlorg()
            If IsNothing(TmpdsAcctSon) OrElse TmpdsAcctSon.Rows.Count = 0 Then
                Continue For
            End If
            '获取并保存帐套信息
            m_dt = OnLoadAcct()
            If IsNothing(m_dt) OrElse m_dt.Rows.Count = 0 Then
                Continue For
            End If
            m_dt.TableName = "AcctData"
            '创建核算主体及所属账簿节点
            For j = 0 To TmpdsOrg.Rows.Count - 1
                TmpNodeOrg = New TreeNode
                ' Column 3 is the code|name text and column 2 is pk_corp, following OnLoadCorp's
                ' column order.
                TmpNodeOrg.Text = TmpdsOrg.Rows(j)(3)
                TmpNodeOrg.Tag = TmpdsOrg.Rows(j)(2)

                TmpNodeAcct.Nodes.Add(TmpNodeOrg)
                m_PK_Corp = TmpdsOrg.Rows(j)(2)
                '加载核算主体
                For k = 0 To TmpdsAcctSon.Rows.Count - 1
                    ' Column 4 of the organisation row is pk_entityorg. An organisation shows only
                    ' under the company whose key equals it.
                    If TmpdsAcctSon.Rows(k)(4) = m_PK_Corp Then
                        TmpNodeSon = New TreeNode
                        TmpNodeSon.Tag = TmpdsAcctSon.Rows(k)(0)
                        TmpNodeSon.Text = TmpdsAcctSon.Rows(k)(1)
                        TmpNodeOrg.Nodes.Add(TmpNodeSon)
                        m_PK_Glorg = TmpdsAcctSon.Rows(k)(0)

                        For t = 0 To m_dt.Rows.Count - 1
                            ' Column 8 of the book row is the organisation key, so each book hangs
                            ' under its own organisation. Column 1 is the book name.
                            If m_dt.Rows(t)(8) = m_PK_Glorg Then
                                TmpNodeBook = New TreeNode
                                TmpNodeBook.Text = m_dt.Rows(t)(1)
                                ' The whole row is stored so that selection and export can read
                                ' the book's keys by column index without another query.
                                TmpNodeBook.Tag = m_dt.Rows(t)
                                TmpNodeSon.Nodes.Add(TmpNodeBook)
                            End If
                        Next
                    End If
                Next
            Next
        Next
        OnSelectFristAcct(TVItems)
        Exit Sub
L1:


    End Sub

    ''' <summary>
    ''' Acts only on book leaves. It reads the keys from the fixed parent chain book, organisation,
    ''' company, database, points the connection at that database, then loads years before periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        ' Only book nodes carry a DataRow Tag, so a click on any other level returns without
        ' changes.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Parent is the organisation node (Tag pk_glorg), its parent is the company node (Tag
            ' pk_corp), and the next parent's text is the database name.
            m_PK_Glorg = e.Parent.Tag
            m_PK_Corp = e.Parent.Parent.Tag
            sCorp = e.Parent.Text
            mDBName = e.Parent.Parent.Parent.Text
            ' bolConWithServer chooses between the single server field and the separate address,
            ' instance and port fields. OnLoadDB, OnLoadCorp and iniTranPar repeat the same
            ' choice.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' OnLoadYear must run first: it sets m_PK_AccPeriod through InitPeriodParas, and
            ' OnLoadPeriod reads months from that key.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub                                     ' 如果是核算主体或年月节点，退出
        End If
        Exit Sub
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' 加载数据库
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDB() As Collections.ArrayList
        ' Connects to the database named master with the entered credentials and asks
        ' DBExpand.xSQL_FindDB for databases holding the four listed tables. OnLoadTree reads
        ' element 0 of the result as the table of names.
        On Error GoTo L0
        Dim TmpArr As New Collections.ArrayList
        ' Assigned first so that the error path at L0 returns this empty list rather than Nothing.
        OnLoadDB = TmpArr
        Dim sConn As String
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        TmpArr = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "BD_CORP,bd_glorg,bd_glorgbook,bd_glbook", 0)      'NC账簿
        ' The message is shown, but the empty list is still returned to the caller.
        If TmpArr.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return TmpArr

        Exit Function
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return OnLoadDB
    End Function

    ''' <summary>
    '''  加载单位信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadCorp() As DataTable
        ' Returns companies whose ishasaccount is 'Y' and whose dr is 0, in the column order code,
        ' name, key, code|name that OnLoadTree reads. Returns Nothing when mDBName is empty, no
        ' row matches, or an error occurs.
        On Error GoTo L0
        Dim sql As String
        Dim m_ds As DataTable = Nothing
        Dim TmpdsAcct As DataTable = Nothing

        OnLoadCorp = TmpdsAcct

        If mDBName = "" Then
            Return TmpdsAcct
            Exit Function
        End If

        ' Sets m_sConn for mDBName as a side effect. The same value is given to the shared client
        ' before the query, and the connection is left in place for the next loaders.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sql = "Select unitcode "
        sql += " , unitname "
        sql += " , pk_corp "
        ' On Oracle and the ODBC driver type, code 01 and name HQ give 01|HQ through ||; the other
        ' types use +.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            sql += " , unitcode || '|' || unitname"
        Else
            sql += " , unitcode + '|' + unitname"
        End If
        sql += " from " & fn_TBName("bd_corp", "")
        sql += " where ishasaccount = 'Y'"
        sql += " and dr=0"
        sql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        m_ds = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(m_ds) OrElse m_ds.Rows.Count = 0 Then
            Return TmpdsAcct
            Exit Function
        End If
        Return m_ds
        Exit Function
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return TmpdsAcct
    End Function
    ''' <summary>
    ''' Uses the shared client as OnLoadCorp left it, with no connection of its own. Column order is
    ''' key, code-name, name, code, entity key, and OnLoadTree reads columns 0, 1 and 4. Returns
    ''' Nothing on no rows or an error.
    ''' </summary>
    Private Function OnLoadGlorg() As DataTable
        On Error GoTo L0
        Dim mdtGlorg As DataTable = Nothing
        Dim sql As String = ""
        OnLoadGlorg = Nothing

        sql = ""
        sql += " select  pk_glorg"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            sql += " , glorgcode|| '-' || glorgname"
        Else
            sql += " , glorgcode + '-' + glorgname"
        End If
        sql += " , glorgname"
        sql += " , glorgcode"
        sql += " , pk_entityorg"
        sql += " from " & fn_TBName("bd_glorg", "")
        ' Rows count when dr is 0 or null; most queries in this form use the same filter.
        sql += " where (dr = 0 or dr is null)"
        sql += " order by 2 "
        mFormInfo.MyP8Client.CommandText = sql
        mdtGlorg = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(mdtGlorg) OrElse mdtGlorg.Rows.Count = 0 Then
            Exit Function
        End If
        Return mdtGlorg
        Exit Function
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return OnLoadGlorg
    End Function

    ''' <summary>
    ''' Qualifies a table name for the current database type. On Oracle with mDBName ACC,
    ''' ("bd_glorg", "o") gives "ACC.bd_glorg o"; on SQL Server it gives "bd_glorg o". Callers that
    ''' pass "bd_invmandoc m" as the name with no alias get the same result, because the alias is
    ''' only appended after a space. A type not listed here yields no table name.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        Dim TBName As String = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then                       'sql server
            TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then                   'oracle
            TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then                   'oscar
            TBName = mDBName & "." & sTableName
        End If

        If sAliasName <> "" Then
            TBName = TBName & " " & sAliasName
        End If

        Return TBName
    End Function

    ''' <summary>
    ''' Lists books whose isstartuse is 'Y', with their organisation and book settings. Columns by
    ''' index: 1 name, 2 book key, 3 currency, 4 period scheme, 5 start period, 6 subject scheme, 7
    ''' start year, 8 organisation key. OnLoadTree, OnLoadYear and iniTranPar read these by
    ''' position, so changing the select order breaks them.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim mdtDown As DataTable = Nothing
        Dim sql As String = ""
        OnLoadAcct = Nothing

        sql = "Select g.glorgbookcode"       '帐套ID，为账簿所属公司实体ID
        sql += ",g.glorgbookname"
        sql += ",g.pk_glorgbook"
        sql += ",b.pk_main_currtype"
        sql += ",b.pk_accperiodscheme"
        sql += ",g.PK_STARTACCPERIOD"
        sql += ",b.pk_subjscheme"
        ' Scalar subquery that turns the book's starting month key into its year through
        ' bd_accperiod. It supplies column 7.
        sql += ",(select p.PERIODYEAR"
        sql += " from " & fn_TBName("bd_accperiodmonth", "m")
        sql += " , " & fn_TBName("bd_accperiod", "p")
        sql += " where m.PK_ACCPERIOD = p.PK_ACCPERIOD"
        sql += " and m.PK_ACCPERIODMONTH = g.PK_STARTACCPERIOD)"
        sql += ",o.pk_glorg "
        sql += " from " & fn_TBName("bd_glorgbook", "g")
        sql += " , " & fn_TBName("bd_glorg", "o")
        sql += " , " & fn_TBName("bd_glbook", "b")
        sql += " where g.pk_glorg = o.pk_glorg"
        sql += " and g.pk_glbook = b.pk_glbook"
        sql += " and (g.dr = 0 or g.dr is null)"
        sql += " and g.isstartuse = 'Y'"
        sql += " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        mdtDown = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(mdtDown) OrElse mdtDown.Rows.Count = 0 Then
            Exit Function
        End If
        Return mdtDown
        Exit Function
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcct
    End Function

    ''' <summary>
    ''' Looks up the company name for the selected organisation, copies the book keys from vAcct,
    ''' and finds the year range. The incoming years are replaced through the ByRef parameters of
    ''' InitPeriodParas; only then is the base given the real range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Dim S_sql As String
        OnLoadYear = False
        ' The base is first told 0, 0. If InitPeriodParas fails, that is the only range it
        ' receives.
        MyBase.OnLoadYear(0, 0)
        S_sql = "select  b.glorgname"
        S_sql += " from " & fn_TBName("bd_glorg", "a")
        S_sql += "," & fn_TBName("bd_glorg", "b")
        ' The first half returns the organisation's name when its parent organisation belongs to
        ' the company. The union's second half returns it when the organisation itself belongs to
        ' the company. GetValue's result becomes sCompanyName.
        S_sql += " where a.pk_entityorg= '" & m_PK_Corp & "'and b.pk_glorg = '" & m_PK_Glorg & "'"
        S_sql += " and a.pk_glorg=b.pid_glorg"
        S_sql += " and (b.dr = 0 or b.dr is null)"
        S_sql += " union all"
        S_sql += " select  "
        S_sql += " glorgname"
        S_sql += " from " & fn_TBName("bd_glorg", "")
        S_sql += " where pk_entityorg= '" & m_PK_Corp & "' and pk_glorg = '" & m_PK_Glorg & "'"
        S_sql += " and (dr = 0 or dr is null)"
        S_sql += " order by 1 "
        ' Re-points the shared client at the selected book's database, since OnLoadTree may have
        ' left it on the last database listed.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = S_sql
        sCompanyName = mFormInfo.MyP8Client.GetValue()
        ' Item indexes follow OnLoadAcct's column order.
        m_PK_GlorgBook = vAcct.Item(2)
        m_PK_Main_CurrType = vAcct.Item(3)
        m_PK_AccPeriodScheme = vAcct.Item(4)
        m_PK_StartAccPeriod = vAcct.Item(5)
        m_PK_SubjScheme = vAcct.Item(6)
        m_StartAccYear = vAcct.Item(7)

        If InitPeriodParas(iStartYear, iEndYear, m_PK_AccPeriod) = False Then    '初始化数据日期范围
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return OnLoadYear
    End Function
    ''' <summary>
    ''' Reads every year of the book's period scheme from the start year on, in ascending order. The
    ''' first row gives the start year and its period key, and the last row gives the end year. With
    ''' years Y, Y+1 and Y+2 the range is Y to Y+2 and the key is that of Y. Returns False, with no
    ''' message, when no row matches or an error occurs.
    ''' </summary>
    Private Function InitPeriodParas(ByRef iStartYear As Integer, ByRef iEndYear As Integer, ByRef s_PK_AccPeriod As String) As Boolean
        On Error GoTo L0
        Dim sql As String = ""
        Dim mdtPeriod As DataTable = Nothing

        InitPeriodParas = False

        '获取启用会计年, F账套信息
        sql = "select p.pk_accperiod, p.periodyear "
        sql += " from " & fn_TBName("bd_accperiod", "p")
        sql += " where p.pk_accperiodscheme = '" & m_PK_AccPeriodScheme & "'"
        ' periodyear is compared as text against the start year string.
        sql += " and p.periodyear >= '" & m_StartAccYear & "'"
        sql += " and (p.dr=0 or p.dr is null)"
        sql += " order by 2"
        mFormInfo.MyP8Client.CommandText = sql
        mdtPeriod = mFormInfo.MyP8Client.GetDataTable()
        If Not (IsNothing(mdtPeriod) OrElse mdtPeriod.Rows.Count = 0) Then
            iStartYear = mdtPeriod.Rows(0)(1)
            s_PK_AccPeriod = mdtPeriod.Rows(0)(0)
            iEndYear = mdtPeriod.Rows(mdtPeriod.Rows.Count - 1)(1)
            InitPeriodParas = True
        End If
        Exit Function
L0:
        Return InitPeriodParas
    End Function

    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As Collections.ArrayList
        Dim BegPeriod As Integer '开始期间
        Dim EndPeriod As Integer '结束期间
        Dim BegYear As Integer   '开始年
        Dim PeriodCount As Integer '期间数
        Dim QuarterCount As Integer '季度数

        Dim tmpArr As New Collections.ArrayList
        PeriodCount = 0
        QuarterCount = 0

        BegYear = mFormInfo.iBegYear
        If EndPeriod <= 0 Then
            EndPeriod = 12
        End If

        For iPeriod As Integer = 0 To EndPeriod - BegPeriod
            PeriodCount += 1
        Next
        QuarterCount = Math.Ceiling((EndPeriod - BegPeriod) / 3)
        tmpArr.Add(PeriodCount)
        tmpArr.Add(QuarterCount)

        OnGetPeriodCount = tmpArr

    End Function

    ''' <summary>
    ''' Gives the base the list of non-adjustment month numbers of m_PK_AccPeriod, or Nothing when
    ''' there are none.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As Collections.ArrayList) As Boolean
        On Error GoTo L0
        Dim bolProcPeriod As Boolean                          '是否按期处理
        Dim sbuff As String
        Dim PeriodDs As DataTable = Nothing
        Dim tmpPeriod As New Collections.ArrayList

        OnLoadPeriod = False
        MyBase.OnLoadPeriod(Nothing)
        sbuff = "select month "
        sbuff += " from " & fn_TBName("bd_accperiodmonth", "")
        sbuff += " where pk_accperiod = '" & m_PK_AccPeriod & "'"
        ' In the book's starting year, months whose key sorts below the starting month key are
        ' left out. This relies on month keys comparing in month order.
        If mFormInfo.iBegYear = m_StartAccYear Then
            sbuff += " and pk_accperiodmonth >= '" & m_PK_StartAccPeriod & "'"
        End If
        sbuff += " and (isadj<>'Y' or isadj is null)"
        sbuff += " and (dr=0 or dr is null)"
        sbuff += " order by 1"

        mFormInfo.MyP8Client.CommandText = sbuff
        PeriodDs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(PeriodDs) OrElse PeriodDs.Rows.Count = 0 Then
            tmpPeriod = Nothing
        Else
            ' Uses the form-level counter i.
            For i = 0 To PeriodDs.Rows.Count - 1
                tmpPeriod.Add(PeriodDs.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(tmpPeriod)
        Exit Function
L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return OnLoadPeriod
    End Function

#End Region
#Region "数据转换"
    ''' <summary>
    ''' Walks the tree recursively and adds the database name (the great-grandparent text) of every
    ''' checked book leaf. A checked higher node adds nothing by itself, and a database with several
    ''' checked books is added once per book.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As Collections.ArrayList) As Boolean
        Dim TmpNode As TreeNode
        For Each TmpNode In e.Nodes             '获得所有待处理的数据库
            ' AndAlso keeps GetType from being called on nodes that already fail an earlier test;
            ' nodes that fail are searched for checked books below them.
            If TmpNode.Checked AndAlso TmpNode.Nodes.Count = 0 AndAlso TmpNode.Tag.GetType Is GetType(DataRow) Then
                '将所有待处理的数据库存入字符串中
                TmpdbArr.Add(TmpNode.Parent.Parent.Parent.Text)
            Else
                GetTranTable(TmpNode, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' The dbname argument is replaced by the list gathered from the checked tree nodes.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim dbArrpara As New Collections.ArrayList
        GetTranTable(TVItems, dbArrpara)
        MyBase.OnTranTableProc(dbArrpara, v)
    End Sub


#End Region
#Region "数据处理"

    ''' <summary>
    ''' Same walk as GetTranTable, but each checked book is exported at once through iniTranPar, so
    ''' books run one after another in tree order. Each book overwrites the shared fields of the one
    ''' before. The True result is set only by a match at this level; results from recursive calls
    ''' are not collected.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim TmpNode As TreeNode
        For Each TmpNode In e.Nodes             '获得所有待处理的数据库
            If TmpNode.Checked AndAlso TmpNode.Nodes.Count = 0 AndAlso TmpNode.Tag.GetType Is GetType(DataRow) Then
                '将所有待处理的数据库存入字符串中
                GetNode = True
                iniTranPar(TmpNode)
            Else
                GetNode(TmpNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' 更新当前选中节点信息
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        m_PK_Corp = e.Parent.Parent.Tag
        mDBName = e.Parent.Parent.Parent.Text
        m_PK_GlorgBook = vAcct.Item(2)

        m_PK_GlorgBook = vAcct.Item(2)
        m_PK_Main_CurrType = vAcct.Item(3)
        m_PK_AccPeriodScheme = vAcct.Item(4)
        m_PK_StartAccPeriod = vAcct.Item(5)
        m_PK_SubjScheme = vAcct.Item(6)
        m_StartAccYear = vAcct.Item(7)
        ' Here the company name is the book node's own text, whereas OnLoadYear takes it from the
        ' organisation tables.
        sCompanyName = e.Text
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' Must precede InitPeriodParas, whose query uses the shared client without setting a
        ' connection.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Only the earliest year's period key is refreshed here, on the book's database.
        InitPeriodParas(0, 0, m_PK_AccPeriod)


        OnTranBatch()
    End Function
    ''' <summary>
    ''' Validates the input, locks the controls, then runs the export on a background worker.
    ''' WorkProc does the work and CompleteProc runs afterwards. The step total comes from
    ''' ProgStepManage, and the helper is also handed to mFormInfo for the base's use.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        ' Re-enabled in CompleteProc, whether the work succeeded or not.
        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Any exception escaping the tree walk becomes e.Result as text. CompleteProc then shows that
    ''' text instead of calling OnTranBatchOK. The progress window is disposed in either case.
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

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A non-empty result means the worker caught an exception, so the success step is skipped.
        If Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' True when the user's selected file types include this one. Every export step in OnMyTranProc
    ''' is gated by it.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Exports one book for one year and period range. A definition file is written first. Then, if
    ''' chosen, the finance files are written over a temporary subject view, and the inventory files
    ''' after them. OnExportOK and a True result happen only when every chosen step succeeds; a
    ''' runtime error is logged to the export path and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1
        Dim ok As Boolean = False

        m_dbArr = Nothing
        ' The range comes from the base on each call, because the form fields may hold the
        ' previous book's values.
        CurYear = MyBase.iCurYear              '年
        BegPeriod = MyBase.iBegPeriod              '月份从
        EndPeriod = MyBase.iEndPeriod              '月份到
        MyBase.sExportPath = MyBase.sTmpExportPath    '导出
        iExportInfo = MyBase.mArrExportInfo        '导出内容
        OnMyTranProc = False

        TranPgr.SetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, MyBase.sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, s, 0, 0, "", "") = False Then
            Exit Function
        Else
            TranPgr.AddStep()
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

                ' The view holds the subjects valid in CurYear. The project-type, account, balance
                ' and voucher queries all join it, so an empty name ends the pass before any
                ' finance file.
                sBD_Accsubj = fn_Get_BD_Accsubj(CurYear)        '科目
                If sBD_Accsubj = "" Then
                    Exit Function
                End If
                ' Each step below returns False when its export call fails or the progress window
                ' reports Stoped.
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                    ' On failure, control goes to L2, past the inventory steps. L2 drops the view
                    ' and returns False without finishing the export files.
                    If OnTranPeriod() = False Then GoTo L2 '期间
                End If

                '调整表问题待解决
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                    If OnTranProjectType() = False Then GoTo L2 '核算项目类别
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                    If OnTranProject() = False Then GoTo L2 '核算项目
                End If
                ' The account step must stay before the balance and voucher steps: it sets
                ' iMaxProjectCount, which sizes their code columns. If accounts are not selected,
                ' those queries use the value left by an earlier pass, or 0.
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                    If OnTranAccount() = False Then GoTo L2      '科目
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                    If OnTranGLBal() = False Then GoTo L2 '余额
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                    If OnTranGLVoucher() = False Then GoTo L2      '凭证
                End If
                ' The view is dropped only after the last finance step that reads it.
                fn_Execute("drop view " & sBD_Accsubj)          '处理临时视图
            End If
            ' A failing inventory step exits at once with False, so the rest of the inventory
            ' files and OnExportOK are skipped. The view has already been dropped by then.
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
                If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then
                    If OnTranICCate() = False Then Exit Function    '存货分类ok和033一样
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then
                    If OnTranICType() = False Then Exit Function    '存货类别为空
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then
                    If OnTranICItem() = False Then Exit Function '存货档案ok使用和033一样的
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then
                    If OnTranICStock() = False Then Exit Function '仓库档案
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then
                    If OnTranICBussType() = False Then Exit Function       '收发类别ok使用和033一样的
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then
                    If OnTranICBal() = False Then Exit Function            '存货余额
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then
                    If OnTranICList() = False Then Exit Function '存货入库单与出库单
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then
                    If OnTranIC_Buy() = False Then Exit Function '采购发票
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then
                    If OnTranIC_Sale() = False Then Exit Function '销售发票
                End If
            End If
        End If

        ' Reached only when every selected step returned True.
        mExportClass.OnExportOK()
        Return True
        Exit Function
' A failed or stopped finance step jumps here. The view is dropped and False is returned.
L2:
        fn_Execute("drop view " & sBD_Accsubj)
        Exit Function
' Runtime errors anywhere in the pass are written to the log in the temporary export path instead
' of being shown.
L1:
        clsFile.xWriteLogs(MyBase.sTmpExportPath, "导出数据失败:" + Err().Description, True)
        Exit Function
    End Function

#Region "财务部分"
    ''' <summary>
    ''' 导出期间
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False

        sql = "SELECT month "
        sql += ",begindate"
        sql += ",enddate"
        sql += " from " & fn_TBName("bd_accperiodmonth", "")
        sql += " where pk_accperiod = '" & m_PK_AccPeriod & "'"
        sql += " and (isadj<>'Y' or isadj is null)"
        sql += " and (dr = 0 or dr is null)"
        sql += " Order by 1 "
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' 导出核算项目类别
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False

        sql = "SELECT bdcode "
        sql += ",bdname"
        sql += " from " & fn_TBName("bd_bdinfo", "")
        sql += " where pk_bdinfo in ( "
        sql += " select b.pk_bdinfo "
        sql += " from " & fn_TBName("bd_subjass", "b")
        sql += " ," & sBD_Accsubj & " a"
        sql += " where b.pk_accsubj = a.pk_accsubj "
        sql += " )"
        sql += " and (dr = 0 or dr is null)"
        sql += " Order by 1 "
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' 导出核算项目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False

        sql = "select distinct (SELECT bdcode from " & fn_TBName("bd_bdinfo", "")
        sql += " Where pk_bdinfo = f.checktype) bdcode,"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Or m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            ' A null valuecode becomes empty text, so a value with check value X yields _X.
            sql += DBExpand.xSQL_IsNull(m_DataBaseType, "f.valuecode", "''") & " + '_' + f.checkvalue"
        Else
            sql += DBExpand.xSQL_IsNull(m_DataBaseType, "f.valuecode", "''") & " || '_' || f.checkvalue"
        End If
        sql += "," & DBExpand.xSQL_IsNull(m_DataBaseType, "f.valueName", "'无'")
        sql += " ,''"
        sql += " ,1"
        sql += " ,1"
        sql += " from " & fn_TBName("gl_freevalue", "f")
        sql += " ,("
        sql += " select distinct b.assid "
        sql += " FROM " & fn_TBName("gl_balance", "b")
        sql += " where b.pk_glorgbook = '" & m_PK_GlorgBook & "'"
        sql += " and b.year = '" & Format(CurYear, "0000") & "'"
        ' Periods compare as two-digit text: BegPeriod 3 gives period < '03', which keeps '01' and
        ' '02'.
        sql += " and b.period < '" & Format(BegPeriod, "00") & "'"
        sql += " and (b.dr = 0 or b.dr is null)"
        sql += " and b.assid is not null"
        sql += " union all "
        sql += " select distinct d.assid "
        sql += " FROM " & fn_TBName("gl_voucher", "v")
        sql += ", " & fn_TBName("gl_detail", "d")
        sql += " where v.pk_corp ='" & m_PK_Corp & "'"
        sql += " and v.pk_glorgbook = '" & m_PK_GlorgBook & "'"
        sql += " and v.year = '" & CurYear & "'"
        sql += " and v.period between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Voucher kinds 2 and 255 and vouchers whose discardflag is not 'N' are excluded.
        ' OnTranGLVoucher uses the same filter, so projects match the exported voucher lines.
        sql += " and v.voucherkind <> 2 "
        sql += " and v.voucherkind <> 255 "
        sql += " and (v.dr=0 or v.dr is null) and v.discardflag='N'"
        sql += " and (d.dr=0 or d.dr is null)"
        sql += " and v.pk_voucher = d.pk_voucher"
        sql += " and d.assid is not null) v "
        sql += " where f.FREEVALUEID =v.assid"
        sql += " order by 1,2"

        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' 导出科目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False

        '获得最大核算项目数
        sql = "Select max(ID) "
        sql += " from " & fn_TBName("bd_subjass", "")
        sql += " where pk_accsubj in ("
        sql += " select pk_accsubj from " & sBD_Accsubj
        sql += ")"
        mFormInfo.MyP8Client.CommandText = sql
        ' clsComm.xFormat converts the scalar to an integer, with 0 passed as its fallback value.
        iMaxProjectCount = clsComm.xFormat(mFormInfo.MyP8Client.GetValue, clsComm.iDataFormat.iInteger, Nothing, 0)

        sql = "SELECT a.subjcode"
        sql += ",a.subjname"
        sql += ",(select typeindex from " & fn_TBName("bd_subjtype", "") & " where pk_subjtype = a.pk_subjtype)"
        ' Direction column: balanorient 1 gives 1, any other value gives -1.
        sql += ",case when a.balanorient = 1 then 1 else -1 end"
        sql += ",(select count(*) from " & fn_TBName("bd_subjass", "") & " where pk_accsubj = a.pk_accsubj and (dr = 0 or dr is null))"
        ' One bdcodeN column per position 1 to iMaxProjectCount, holding the category code at that
        ' position. With a maximum of 2 the row ends with bdcode1 and bdcode2.
        For i = 1 To iMaxProjectCount
            sql += ",(select max(b.bdcode) "
            sql += " from " & fn_TBName("bd_bdinfo b", "")
            sql += "," & fn_TBName("bd_subjass s", "")
            sql += " where b.pk_bdinfo = s.pk_bdinfo"
            sql += " and s.pk_accsubj = a.pk_accsubj"
            sql += " and s.id = " & i
            sql += " and (s.dr = 0 or s.dr is null)"
            sql += " )"
            sql += " bdcode" & i
        Next
        sql += " FROM " & sBD_Accsubj & " a"
        sql += " Order by 1"

        ' iMaxProjectCount is passed as the column count, matching the extra columns built above.
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' 导出科目余额
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' One query per period. BegPeriod writes the file with False as the flag argument, and
            ' every later period passes True.
            For i = BegPeriod To EndPeriod
                sql = "SELECT subjcode"
                sql += ",qj "
                sql += " ,sum(qcje)"
                sql += " ,sum(qcsl)"
                sql += " ,sum(jf)"
                sql += " ,sum(df)"
                sql += " ,sum(jfsl)"
                sql += " ,sum(dfsl)"
                sql += " from ("
                sql += "SELECT p.subjcode"
                sql += "," & i & " qj "
                ' Signed opening balance for period i. Debit minus credit before period i, negated
                ' when balanorient is not 1: debit 100 and credit 30 give 70, or -70.
                sql += " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) qcje"
                sql += " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) qcsl"
                sql += " ,0 jf"
                sql += " ,0 df"
                sql += " ,0 jfsl"
                sql += " ,0 dfsl"
                sql += " FROM " & fn_TBName("gl_balance", "b")
                sql += " ," & sBD_Accsubj & " a"
                sql += " ," & sBD_Accsubj & " p"
                sql += " where a.pk_accsubj = b.pk_accsubj"
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    ' Prefix match rolls each subject's balance into every subject whose code
                    ' starts it, so a row of 100101 counts for both 1001 and 100101. The ODBC
                    ' driver type compares the leading characters instead of using LIKE.
                    sql += " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
                    sql += " and left(a.subjcode,length(p.subjcode)) = p.subjcode"
                Else
                    sql += " and a.subjcode Like p.subjcode + '%'"
                End If

                sql += " and b.pk_glorgbook = '" & m_PK_GlorgBook & "'"
                sql += " and b.year = '" & Format(CurYear, "0000") & "'"
                sql += " and b.period < '" & Format(i, "00") & "'"
                sql += " and (b.dr = 0 or b.dr is null)"
                sql += " group by p.pk_accsubj,p.subjcode,p.balanorient"
                ' The second half adds period i's own debit and credit amounts and quantities,
                ' unsigned. The outer query sums both halves per subject and period.
                sql += vbNewLine & " UNION ALL " & vbNewLine
                sql += " SELECT p.subjcode"
                sql += "," & i & " qj "
                sql += " ,0 qcje"
                sql += " ,0 qcsl"
                sql += " ,b.localdebitamount jf"
                sql += " ,b.localcreditamount df"
                sql += " ,b.debitquantity jfsl"
                sql += " ,b.creditquantity dfsl"
                sql += " FROM " & fn_TBName("gl_balance", "b")
                sql += " ," & sBD_Accsubj & " a"
                sql += " ," & sBD_Accsubj & " p"
                sql += " where a.pk_accsubj = b.pk_accsubj"
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sql += " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
                    sql += " and left(a.subjcode,length(p.subjcode)) = p.subjcode"
                Else
                    sql += " and a.subjcode Like p.subjcode + '%'"
                End If

                sql += " and b.pk_glorgbook = '" & m_PK_GlorgBook & "'"
                sql += " and b.year = '" & Format(CurYear, "0000") & "'"
                sql += " and b.period = '" & Format(i, "00") & "'"
                sql += " and (b.dr = 0 or b.dr is null)"
                sql += " ) a"
                sql += " group by subjcode,qj"
                sql += " order by 1,2"

                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
                        GoTo L2
                    End If
                Else
                    If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, True, 1, "") = False Then
                        GoTo L2
                    End If
                End If
            Next
            If TranPgr.Stoped Then
                GoTo L2
            End If
            TranPgr.AddStep()
        Else
            ' Opening balances before BegPeriod, grouped by subject and by ValueCode1 to
            ' ValueCodeN. The first half gives each subject and its prefix ancestors a row with
            ' blank codes. The second half adds a row per auxiliary value set of subjects that
            ' have assignments.
            sql = ""
            '计算最大核算项目数的第一列
            sql += " select subjcode"
            For i = 1 To iMaxProjectCount
                sql += ",ValueCode" & i
            Next
            '增加期初数和BegPeriod-1期的发生额
            sql += ",sum(qcye)"
            sql += ",sum(qcsl)"
            sql += " from ("
            sql += " SELECT p.subjcode"
            For i = 1 To iMaxProjectCount
                sql += ",''as ValueCode" & i
            Next
            sql += " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) as qcye"
            sql += " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) as qcsl"
            sql += " FROM " & fn_TBName("gl_balance", "b")
            sql += " ," & sBD_Accsubj & " a"
            sql += " ," & sBD_Accsubj & " p"
            sql += " where a.pk_accsubj = b.pk_accsubj"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql += " and a.subjcode Like p.subjcode || '%'"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
                sql += " and left(a.subjcode,length(p.subjcode)) = p.subjcode"
            Else
                sql += " and a.subjcode Like p.subjcode + '%'"
            End If

            sql += " and b.pk_glorgbook = '" & m_PK_GlorgBook & "'"
            sql += " and b.year = '" & Format(CurYear, "0000") & "'"
            sql += " and b.period < '" & Format(BegPeriod, "00") & "'"
            sql += " and (b.dr = 0 or b.dr is null)"
            sql += " group by p.pk_accsubj,p.subjcode,p.balanorient"
            sql += vbNewLine & " UNION ALL " & vbNewLine
            sql += " SELECT a.subjcode"
            For i = 1 To iMaxProjectCount
                sql += ",(select "
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Or m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                    sql += DBExpand.xSQL_IsNull(m_DataBaseType, "f.valuecode", "''") & " + '_' + f.checkvalue"
                Else
                    sql += DBExpand.xSQL_IsNull(m_DataBaseType, "f.valuecode", "''") & " || '_' || f.checkvalue"
                End If
                sql += " from " & fn_TBName("gl_freevalue f", "")
                sql += " where f.freevalueid = b.assid"
                ' Position N reads the free value stored at assindex N-1, so ValueCode1 comes from
                ' assindex 0.
                sql += " and f.assindex = " & i - 1
                sql += " ) as ValueCode" & i
            Next
            sql += " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)  as qcye"
            sql += " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) as qcsl"
            sql += " FROM " & sBD_Accsubj & " a"
            sql += " ," & fn_TBName("gl_balance", "b")
            sql += " where b.pk_glorgbook = '" & m_PK_GlorgBook & "'"
            sql += " and b.year = '" & Format(CurYear, "0000") & "'"
            sql += " and b.period < '" & Format(BegPeriod, "00") & "'"
            sql += " and (b.dr = 0 or b.dr is null)"
            sql += " and a.pk_accsubj = b.pk_accsubj"
            sql += " and b.assid is not null"
            sql += " and a.pk_accsubj in (select pk_accsubj from " & fn_TBName("bd_subjass", "") & ")"
            sql += " group by a.pk_accsubj,a.subjcode,a.balanorient,b.assid"
            sql += " ) vv"
            sql += " group by subjcode"
            For i = 1 To iMaxProjectCount
                sql += ",ValueCode" & i
            Next
            sql += " Order By 1"

            ' Adds the code columns to the sort: with a maximum of 2 the order is 1,2,3.
            For i = 1 To iMaxProjectCount
                sql += "," & i + 1
            Next

            If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") = False Then
                GoTo L2
            End If
            If TranPgr.Stoped Then
                GoTo L2
            End If
            TranPgr.AddStep()
        End If
        ' Set only after every export call succeeded; all earlier exits to L2 keep False.
        OnTranGLBal = True
L2:
    End Function
    ''' <summary>
    ''' 导出凭证
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""    '语句
        OnTranGLVoucher = False

        sql = "SELECT ''"
        sql += ",v.prepareddate"
        sql += ",v.period"
        sql += ",(select vouchtypename"
        sql += " from " & fn_TBName("bd_voucherType", "")
        sql += " where pk_vouchertype = v.pk_vouchertype )"
        sql += ",v.no"
        sql += ",v.attachment"
        sql += ",(select subjcode "
        sql += " from " & sBD_Accsubj
        sql += " where pk_accsubj = d.pk_accsubj)"
        For i = 1 To iMaxProjectCount
            sql += ",(select "
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Or m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
                sql += DBExpand.xSQL_IsNull(m_DataBaseType, "f.valuecode", "''") & " + '_' + f.checkvalue"
            Else
                sql += DBExpand.xSQL_IsNull(m_DataBaseType, "f.valuecode", "''") & " || '_' || f.checkvalue"
            End If
            sql += " from " & fn_TBName("gl_freevalue f", "")
            sql += " where f.freevalueid = d.assid"
            sql += " and f.assindex = " & i - 1
            sql += ") "
        Next
        sql += ",d.explanation"
        sql += ",d.localdebitamount"
        sql += ",d.localcreditamount"
        sql += ",d.debitquantity"
        sql += ",d.creditquantity"
        sql += ",''"
        sql += " FROM " & fn_TBName("gl_voucher", "v")
        sql += ", " & fn_TBName("gl_detail", "d")
        sql += " where v.pk_corp ='" & m_PK_Corp & "'"
        sql += " and v.pk_glorgbook = '" & m_PK_GlorgBook & "'"
        sql += " and v.year = '" & CurYear & "'"
        sql += " and v.period between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sql += " and v.voucherkind <> 2 "
        sql += " and v.voucherkind <> 255 "
        sql += " and (v.dr=0 or v.dr is null) and v.discardflag='N'"
        sql += " and (d.dr=0 or d.dr is null)"
        sql += " and v.pk_voucher = d.pk_voucher"
        sql += " order by v.period,v.pk_vouchertype,v.no,d.pk_detail"

        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function
#End Region
#Region "存货部分"
    ''' <summary>
    ''' 存货分类
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICCate() As Boolean
        Dim sql As String = ""        '语句
        OnTranICCate = False

        sql = "SELECT invclasscode"
        sql += ",invclassname"
        sql += " FROM  " & fn_TBName("bd_invcl", "")
        sql += " where (dr=0 or dr is null)"
        sql += " Order by 1"
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function     '导出存货分类
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICCate = True
    End Function
    ''' <summary>
    ''' 存货类别
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICType() As Boolean
        Dim sql As String = ""        '语句
        OnTranICType = False

        sql = " "
        If mExportClass.xExportZeroFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICType, TranPgr) = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICType = True
    End Function
    ''' <summary>
    ''' 存货档案
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICItem() As Boolean
        Dim sql As String = ""        '语句
        OnTranICItem = False

        sql = "SELECT b.invcode"
        sql += ",b.invname"
        sql += ",(select invclasscode from " & fn_TBName("bd_invcl", "") & " where pk_invcl = b.pk_invcl)"
        sql += ",''"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            ' Specification and type are joined with a space, using the dialect's concatenation
            ' operator.
            sql += ",b.invspec || ' ' || b.invtype "
        Else
            sql += ",b.invspec + ' ' + b.invtype "
        End If
        sql += ",(select measname from " & fn_TBName("bd_measdoc", "") & " where pk_measdoc= b.pk_measdoc)"
        sql += ",m.planprice "      '计划单价：取数据库分的存货档案
        sql += ",m.refsaleprice "   '参考售价，默认取销售报价
        sql += ",m.costprice "   '成本价
        sql += "," & 2
        sql += " FROM  " & fn_TBName("bd_invmandoc m", "")
        sql += " , " & fn_TBName("bd_invbasdoc b", "")
        sql += " where m.pk_corp = '" & m_PK_Corp & "'"
        sql += " and m.pk_invbasdoc = b.pk_invbasdoc"
        sql += " and (m.dr=0 or m.dr is null)"
        sql += " and (b.dr=0 or b.dr is null)"
        sql += " Order by 1"
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICItem = True
    End Function
    ''' <summary>
    ''' 仓库档案
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICStock() As Boolean
        Dim sql As String = ""        '语句
        OnTranICStock = False

        sql = "SELECT storcode"
        sql += ",storname"
        sql += " FROM " & fn_TBName("bd_stordoc", "")
        sql += " where pk_corp = ''"                           '没有公司概念
        sql += " and (dr=0 or dr is null)"
        sql += " Order by 1 "
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICStock = True
    End Function
    ''' <summary>
    ''' 收发类别
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICBussType() As Boolean
        Dim sql As String = ""        '语句               '获取为库存管理下的收发类别档
        OnTranICBussType = False

        sql = "SELECT pk_rdcl"
        sql += ",rdname "
        sql += ",rdflag"
        sql += " FROM " & fn_TBName("bd_rdcl", "")
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICBussType = True
    End Function
    ''' <summary>
    ''' 存货余额
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICBal() As Boolean
        Dim sql As String = ""        '语句
        OnTranICBal = False

        sql = "SELECT e.caccountmonth"
        sql += ",(select i.invcode from  " & fn_TBName("bd_invbasdoc i", "")
        sql += " ," & fn_TBName("bd_invmandoc m", "")
        sql += " where i.pk_invbasdoc=m.pk_invbasdoc"
        sql += " and m.pk_invmandoc = e.cinventoryid"
        sql += " )"
        '数量
        sql += ",sum(e.nabnum) + sum(b.noutnum) - sum(b.ninnum)"       '取2月底期末数量 + 月末出库数量，减入库数量
        '金额
        sql += ",sum(e.nabmny) + sum(b.noutmny) - sum(b.ninmny)"       '取2月底期末金额 + 月末出库金额，减入库金额

        '入库数量
        sql += ",sum(e.ninnum)"
        '入库金额
        sql += ",sum(e.ninmny)"
        '出库数量
        sql += ",sum(e.noutnum)"
        '出库金额
        sql += ",sum(e.noutmny)"
        '月末入
        '月末数量
        sql += ",sum(b.ninnum)"
        '月末金额
        sql += ",sum(b.ninmny)"
        '月末出
        '月末数量
        sql += ",sum(b.noutnum)"
        '月末金额
        sql += ",sum(b.noutmny)"
        '期初数量
        sql += ",sum(e.nabnum)"
        '期初成本金额
        sql += ",sum(e.nabmny)"
        '期初核算调整成本金额：年初存货结转成本后由核算系统录入凭证和用友关联
        '截至到2月底的期初调整金额+2月份净发生调整额（入库调整取正数出库调整取负数）
        sql += ",sum(e.nabvarymny) + sum(b.noutvarymny) - sum(b.ninvarymny) "
        '入库调整金额未记账的
        sql += ",sum(e.ninvarymny)"
        '出库调整金额未记账的
        sql += ",sum(e.noutvarymny)"
        '月初入库调整
        sql += ",sum(b.ninvarymny)"
        '月初出库调整
        sql += ",sum(b.noutvarymny)"

        sql += ",sum(e.nabvarymny)"

        sql += " FROM " & fn_TBName("ia_monthledger e", "")
        sql += ", " & fn_TBName("ia_monthledger b", "")
        sql += " Where b.cinventoryid = e.cinventoryid"
        sql += " and b.caccountyear = e.caccountyear"
        sql += " and b.caccountmonth = e.caccountmonth"
        sql += " and b.crdcenterid = e.crdcenterid "    '需要加入仓库
        sql += " and e.pk_corp = '" & m_PK_Corp & "'"
        sql += " and e.frecordtypeflag = 3"       '获取月初期末
        sql += " and e.caccountyear = '" & CurYear & "'"
        sql += " and e.caccountmonth between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sql += " and (e.dr=0 or e.dr is null)"
        sql += " and b.pk_corp = '" & m_PK_Corp & "'"
        sql += " and b.frecordtypeflag = 2"       '获取月内发生
        sql += " and b.caccountyear = '" & CurYear & "'"
        sql += " and b.caccountmonth between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sql += " and (b.dr=0 or b.dr is null)"
        sql += " GROUP BY e.cinventoryid,e.caccountmonth "     '物料编码分组
        sql += " ORDER BY  1,2 "
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICBal = True
    End Function
    ''' <summary>
    ''' 存货出入库单
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICList() As Boolean
        Dim sql As String = ""        '语句
        OnTranICList = False

        sql = "SELECT ''"
        sql += ",m.cdispatchid"
        sql += ",m.vbillcode "                    '单号
        sql += ",m.dbilldate"
        sql += ",(select storcode from " & fn_TBName("bd_stordoc", "") & " where pk_stordoc=m.cwarehouseid)"  '仓库
        sql += ",''"
        sql += ",(select custname from " & fn_TBName("bd_cubasdoc", "") & " where pk_cubasdoc=m.ccustomvendorid)" '客商编号,获取到收入货单位
        sql += ",(select invcode  from " & fn_TBName("bd_invbasdoc", "bd_invbasdoc")    '取到存货基本档案，需要带上存货管理档案中的公司，后期调整
        sql += "," & fn_TBName("bd_invmandoc", "bd_invmandoc")
        sql += " Where bd_invmandoc.pk_invbasdoc = bd_invbasdoc.pk_invbasdoc"
        sql += " and bd_invmandoc.pk_invmandoc =b.cinventoryid)"
        sql += ",b.nprice"                         '未税单价
        sql += ",b.nnumber"                        '数量
        sql += ",b.nmoney"     '金额
        sql += ",b.nplanedprice"                   '未税计价
        sql += ",b.nplanedmny"                     '金额
        sql += ",m.vnote"                          '摘要
        sql += ",(select user_name from " & fn_TBName("sm_user", "") & " where cuserid=m.coperatorid)"               '制单人  128
        sql += " FROM " & fn_TBName("ia_bill m", "")
        sql += "     ," & fn_TBName("ia_bill_b b", "")
        sql += " where m.cbillid = b.cbillid"
        sql += " and m.pk_corp='" & m_PK_Corp & "'"
        sql += " and m.caccountyear ='" & CurYear & "'"
        sql += " and m.caccountmonth Between '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "'"
        sql += " and m.dr=0 and b.dr=0"
        sql += " and m.cbilltypecode<>'IG'"
        sql += " ORDER BY m.dbilldate,m.vbillcode,m.cdispatchid,b.irownumber"
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranICList = True
    End Function

    ''' <summary>
    ''' Exports purchase invoice lines. They are bills whose trimmed type code is D1, whose qcbz is
    ''' 'N' and whose source flag is 4 or 16, in the company, year and period range, ordered by
    ''' date, bill and line.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim sql As String = ""        '语句
        OnTranIC_Buy = False

        sql = "SELECT ''"
        sql += ",m.djrq"
        sql += ",case when m.lybz=4 then '采购系统' when m.lybz=16 then '内部交易' else '其他' end "
        sql += ",m.djbh "
        sql += ",''"
        sql += ",(select custname from " & fn_TBName("bd_cubasdoc", "") & " where pk_cubasdoc =b.hbbm)"
        sql += ",(select currtypename from " & fn_TBName("bd_currtype", "") & " where pk_currtype=b.bzbm)"
        sql += ",b.bbhl  "
        sql += ",(select invcode from " & fn_TBName("bd_invbasdoc", "") & " where pk_invbasdoc=b.cinventoryid)"
        sql += ",b.dfshl "
        sql += ",''"
        sql += ",b.hsdj"    '采购单价 = 含税单价
        sql += ",b.dfbbje"  '采购金额  对方统一货币金额
        sql += ",1"                      '单位
        sql += ",b.sl"      '数量
        sql += ",b.dfbbsj "  '采购辅币金额 = 采购金额*采购数量
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            ' Header comment and line note are joined with no separator.
            sql += ",m.scomment || b.zy "            '摘要
        Else
            sql += ",m.scomment + b.zy "            '摘要
        End If
        sql += ",''"
        sql += ",(select user_name from " & fn_TBName("sm_user", "") & " where cuserid= m.zdr)"   'DocumentMaker  从采购刷新id报错，改为取制单人
        sql += " FROM " & fn_TBName("arap_djzb", "m")
        sql += "    , " & fn_TBName("arap_djfb", "b")
        sql += " WHERE  m.vouchid=b.vouchid"
        sql += " and (m.dr=0 or m.dr is null)"
        sql += " and (b.dr=0 or b.dr is null)"
        sql += " and m.dwbm = '" & m_PK_Corp & "'"
        sql += " and ltrim(rtrim(m.djlxbm))='D1'"   '取采购发票
        sql += " and m.qcbz='N'"
        sql += " and m.lybz in (4,16)"              '来源标志取采购系统
        sql += " and m.djkjnd ='" & CurYear & "'"
        sql += " and m.djkjqj Between '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "'"
        sql += " Order by m.djrq, m.vouchid,b.fb_oid "
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' Same layout as OnTranIC_Buy, but for type D0 bills from any source. The CASE labels each
    ''' known source flag value, and any other value gets the else label.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim sql As String = ""        '语句
        OnTranIC_Sale = False

        sql = "SELECT ''"
        sql += ",m.djrq"
        sql += ",case  when m.lybz=0  then '本系统' "
        sql += " when m.lybz=3  then '销售系统' "
        sql += " when m.lybz=4  then '采购系统' "
        sql += " when m.lybz=5  then '资金结算' "
        sql += " when m.lybz=6  then '网上银行' "
        sql += " when m.lybz=8  then '票据管理' "
        sql += " when m.lybz=9  then '协同单据' "
        sql += " when m.lybz=10 then '信贷系统' "
        sql += " when m.lybz=11 then '汇兑损益系统' "
        sql += " when m.lybz=12 then '项目管理' "
        sql += " when m.lybz=13 then '全面预算' "
        sql += " when m.lybz=14 then '签字确认' "
        sql += " when m.lybz=15 then '发运管理' "
        sql += " when m.lybz=16 then '内部交易' "
        sql += " when m.lybz=17 then '外部交换平台' "
        sql += " when m.lybz=18 then '资金计息' "
        sql += " when m.lybz=19 then '库存管理' "
        sql += " else '其他' end "
        sql += ",m.djbh "
        sql += ",''"
        sql += ",(select custname from " & fn_TBName("bd_cubasdoc", "") & " where pk_cubasdoc =b.hbbm)"
        sql += ",(select currtypename from " & fn_TBName("bd_currtype", "") & " where pk_currtype=b.bzbm)"
        sql += ",b.bbhl  "
        sql += ",(select invcode from " & fn_TBName("bd_invbasdoc", "") & " where pk_invbasdoc=b.cinventoryid)"
        sql += ",b.jfshl "
        sql += ",''"
        sql += ",b.hsdj"    '单价 = 含税单价
        sql += ",b.jfbbje"  '金额  对方统一货币金额
        sql += ",1"                      '单位
        sql += ",b.sl"      '数量
        sql += ",b.jfbbsj "  '辅币金额
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            sql += ",m.scomment || b.zy "            '摘要
        Else
            sql += ",m.scomment + b.zy "            '摘要
        End If
        sql += ",''"
        sql += ",(select user_name from " & fn_TBName("sm_user", "") & " where cuserid= m.zdr)"   'DocumentMaker  改为取制单人
        sql += " FROM " & fn_TBName("arap_djzb", "m")
        sql += "    , " & fn_TBName("arap_djfb", "b")
        sql += " WHERE  m.vouchid=b.vouchid"
        sql += " and (m.dr=0 or m.dr is null)"
        sql += " and (b.dr=0 or b.dr is null)"
        sql += " and m.dwbm = '" & m_PK_Corp & "'"
        sql += " and ltrim(rtrim(m.djlxbm))='D0'"            '取销售发票
        sql += " and m.qcbz='N'"
        sql += " and m.djkjnd ='" & CurYear & "'"
        sql += " and m.djkjqj Between '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "'"
        sql += " Order by m.djrq, m.vouchid,b.fb_oid "
        If mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        OnTranIC_Sale = True
    End Function

#End Region
#Region "临时函数"
    ''' <summary>
    ''' Creates a view of the subjects in effect for iYear. Current subjects of the book and scheme
    ''' are kept unless a history record covers that year; covering history records are added in
    ''' their place, one row per subject through max(). Returns the view name, or empty text when
    ''' the statement failed.
    ''' </summary>
    Private Function fn_Get_BD_Accsubj(ByVal iYear As Long) As String
        Dim sRetView As String = ""
        Dim sDataView As String
        Dim sql As String
        Try
            ' The name carries a suffix taken from the current time, so each pass creates a new
            ' view. OnMyTranProc drops it by the returned name.
            sDataView = "v_tmp_p6GetData_" & Format(Now, "yyyymmddhhmmss")

            sql = "create view " & sDataView & " as "
            sql += " select pk_accsubj,subjcode,subjname,pk_subjtype,balanorient "
            sql += " from " & fn_TBName("bd_accsubj", "")
            sql += " where pk_glorgbook = '" & m_PK_GlorgBook & "'"
            sql += " and   pk_subjscheme = '" & m_PK_SubjScheme & "'"
            sql += " AND   beginyear <= '" & iYear & "'"
            sql += " AND  (endyear >= '" & iYear & "' or endyear is null)"
            sql += " and   (dr = 0 or dr is null)"
            '调整后的历史还原
            sql += " and pk_accsubj not in ("
            sql += " select pk_accsubj"
            sql += " From " & fn_TBName("bd_accsubj_histry", "")
            sql += " where pk_glorgbook = '" & m_PK_GlorgBook & "'"
            sql += " and  (pk_subjscheme = '" & m_PK_SubjScheme & "' or createcorp='" & m_PK_Corp & "')"
            sql += " AND   beginyear <= '" & iYear & "'"
            ' History covers a year when beginyear <= year and endyear > year (or is null). The
            ' same test in the union's second half keeps exactly the excluded subjects.
            sql += " AND  (endyear > '" & iYear & "' or endyear is null)"
            sql += ")"
            '本年新增科目处理
            sql += " union all"
            sql += " select pk_accsubj,max(subjcode) as subjcode,max(subjname) as subjname,max(pk_subjtype) as pk_subjtype,max(balanorient) as balanorient"
            sql += " From " & fn_TBName("bd_accsubj_histry", "")
            sql += " where pk_glorgbook = '" & m_PK_GlorgBook & "'"
            sql += " and  (pk_subjscheme = '" & m_PK_SubjScheme & "' or createcorp='" & m_PK_Corp & "')"
            sql += " AND   beginyear <= '" & iYear & "'"
            sql += " AND  (endyear > '" & iYear & "' or endyear is null)"
            sql += " group by pk_accsubj "
            If fn_Execute(sql) Then
                sRetView = sDataView
            End If
        Catch ex As Exception
            clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" + ex.Message, True)
        End Try
        Return sRetView
    End Function
    '执行语句:true 成功:false失败
    Private Function fn_Execute(ByVal sql As String) As Boolean
        On Error GoTo L0
        Dim MyP8Client As New P8Client(m_DataBaseType)
        Dim S_SQL As String = ""
        fn_Execute = False
        MyP8Client.ConnectionString = m_sConn
        MyP8Client.CommandText = sql
        S_SQL = MyP8Client.Exec()
        If S_SQL = "" Then
            fn_Execute = True
        End If
        Exit Function

L0:
        ModPub.MsgBox(Err().Description, MsgBoxStyle.Critical, "")
        Return fn_Execute
    End Function
#End Region

#End Region

End Class
