' Builds a tree of databases, companies and ledger books from a database server, then exports the
' checked books' finance data through CommLib's export class: periods, partner categories, partner
' records, subjects, balances and vouchers. OnLoadTree connects to the master database and lists
' candidate databases. For each database it sets mDBName and m_PK_Corp before calling OnLoadCorp
' and OnLoadAcct, so these shared fields always describe the node being filled. Selecting a book
' runs OnLoadTreeItem, which sets vAcct before OnLoadYear and OnLoadPeriod read it. OnTranProc
' starts a background worker whose WorkProc walks the tree; for each checked book, iniTranPar
' points the shared fields and connection at that book and calls OnTranBatch. OnMyTranProc writes
' the define file, then runs each selected step in a fixed order and stops at the first failure or
' stop request.
Imports System.Math
Imports CommLib.ModPub
Imports SysProg.SysProgress
Imports p8Form.frmP8Form
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.DBExpand

''' <summary>
''' The form-level fields below carry the current database, company and book between the tree
''' handlers and the export steps, which work on one book at a time.
''' </summary>
Public Class frmNC20
    Inherits p8Form.frmP8Form

    Private mFormInfo As New p8Form.clsForm

    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the current book's database. OnLoadCorp, OnLoadYear and iniTranPar
    ''' each rebuild it from the same server fields, so it always points at mDBName.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name of the node in use. Besides choosing the connection, it is the Oracle schema
    ''' prefix added by fn_TBName, so it must be set before any query text is built.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Company key, taken from the part of a company node's text before the pipe. Every
    ''' company-filtered query doubles its single quotes before embedding it.
    ''' </summary>
    Private m_PK_Corp As String = ""        '当前公司
    Private m_PK_Acct As String = ""        '当前帐套
    ''' <summary>
    ''' DataRow of the selected book, in OnLoadAcct's column order. Index 5, the start period, is
    ''' read by OnLoadYear.
    ''' </summary>
    Private vAcct As DataRow
    '导出时使用
    Private TranPgr As SysProg.AsyncHelper
    Private m_dbArr() As System.Collections.ArrayList = Nothing
    ''' <summary>
    ''' Year and period range are copied from the base at the start of OnMyTranProc, so every step
    ''' of one book uses the same values.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree. fn_TBName and the dialect branches in the export
    ''' queries read it.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType     '数据库类型

    Private iExportInfo As ArrayList
    Private iMaxProjectCount As Integer
    Private i As Integer, s, sBegPeriod As String
    Private TmpData As DataTable
    Private sql As String = ""
    ''' <summary>
    ''' Running total kept by OnGetAcctCount; OnGetSetp resets it to zero before each count.
    ''' </summary>
    Private iAcctCount As Integer = 0
    Private m_PK_StartAccPeriod As String
    Private m_StartAccYear As String
    Private m_PK_AccPeriod As String
    Private sBD_Accsubj As String

    ''' <summary>
    ''' The base start routine runs twice: first with Nothing, then with mFormInfo once its database
    ''' types, collection type and export info are filled. Oracle is set as the default database
    ''' type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle, eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_DB2}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always returns False, whatever StartPara holds.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function

    ''' <summary>
    ''' Counts how many of the finance export file types listed here are selected in
    ''' mclsExportFileType. Nothing is added unless the finance export info is chosen.
    ''' </summary>
    Private Function xGetStepValues() As Integer
        Dim lngSteps As Integer
        Dim tmpExportInfo As New ArrayList
        With mArrExportInfo
            If (.Contains(clsComm.eExportInfo.iExportInfo_Fin)) Then
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportProject))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportAccount))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
            End If
            If (.Contains(clsComm.eExportInfo.iExportInfo_Fin)) Then
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportProject))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportProject))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportProject))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportAccount))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportGLBalFull))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
                tmpExportInfo.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
            End If

            ' Starts from the full list size and subtracts one for each entry whose type is not
            ' selected, checking each entry separately. With the finance info chosen the lists
            ' hold 15 entries; if only the period type is unselected, its two entries are removed
            ' and 13 remain.
            lngSteps = tmpExportInfo.Count
            For i As Integer = 0 To tmpExportInfo.Count - 1
                If Not mclsExportFileType.mArrExportFileType.Contains(Val(tmpExportInfo.Item(i))) Then
                    lngSteps = lngSteps - 1
                End If
            Next
        End With
        Return lngSteps
    End Function

    ''' <summary>
    ''' Recursively counts checked book nodes under e. A node counts when it is checked, childless
    ''' and tagged with a DataRow; every other node is descended into, which adds nothing for a
    ''' childless node. The count goes into iAcctCount rather than the return value, so callers
    ''' reset it first.
    ''' </summary>
    Private Function OnGetAcctCount(ByVal e As Object) As Boolean
        For Each TN As TreeNode In e.Nodes
            If TN.Checked AndAlso TN.Nodes.Count = 0 AndAlso TN.Tag.GetType Is GetType(DataRow) Then
                iAcctCount = iAcctCount + 1
            Else
                OnGetAcctCount(TN)
            End If
        Next
    End Function

    ''' <summary>
    ''' Total progress steps: steps per book, times the number of collection units in the chosen
    ''' format, times the number of checked books.
    ''' </summary>
    Private Function OnGetSetp() As Integer
        OnGetSetp = 0
        Dim TmpSubCount As Integer = 0
        Dim TmpMonthCount As Integer = 0
        Dim TmpQuarterCount As Integer = 0
        Dim iYear As Integer = 0

        '每个账套的步长
        Dim lngSteps As Integer = 0
        lngSteps = xGetStepValues() + 1      '加各帐套下的公司名称创建
        iAcctCount = 0
        Call OnGetAcctCount(TVItems)
        ' The function name holds the book count so it can be tested below, while lngSteps carries
        ' the total that is returned.
        OnGetSetp = iAcctCount
        ' After the loop, TmpSubCount is the number of years in range; for example, a range from
        ' one year to the year two later gives 3.
        For iYear = Me.iBegYear To Me.iEndYear
            TmpSubCount = TmpSubCount + 1
            Dim tmpArr As ArrayList = OnGetPeriodCount(iYear)
            TmpMonthCount = TmpMonthCount + tmpArr(0)           '月末
            TmpQuarterCount = TmpQuarterCount + tmpArr(1)       '季末
        Next
        ' Example: 5 selected steps give 6 per book; the Year format over 2 years makes 12, and 3
        ' checked books make 36. The Period format leaves the per-book figure unchanged, and a
        ' format matching none of these skips the multiplication.
        If Me.m_CurCollectFormat = CommLib.clsMenu.eCollectFormat.Month Then
            lngSteps = lngSteps * TmpMonthCount
        ElseIf Me.m_CurCollectFormat = CommLib.clsMenu.eCollectFormat.Quarter Then
            lngSteps = lngSteps * TmpQuarterCount
        ElseIf Me.m_CurCollectFormat = CommLib.clsMenu.eCollectFormat.Year Then
            If TmpSubCount <> 0 Then
                lngSteps = lngSteps * TmpSubCount
            End If
        ElseIf Me.m_CurCollectFormat = CommLib.clsMenu.eCollectFormat.Period Then
            lngSteps = lngSteps * 1
        End If
        ' A book count of zero leaves the total unmultiplied rather than zero.
        If OnGetSetp <> 0 Then
            lngSteps = lngSteps * OnGetSetp
        End If
        Return lngSteps
    End Function

    ''' <summary>
    ''' Rebuilds the tree with three levels: database, then company, then book. A raised error jumps
    ''' to an empty handler, so loading stops silently and keeps the nodes already added.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo OnErr
        ' Must come before any fn_TBName call, because the Oracle schema prefix depends on it.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim tmpData As DataTable
        Dim tmpCorp As DataTable
        '1. find all DB
        Dim tmpDBList As ArrayList = OnLoadDB()
        ' The first item of OnLoadDB's list is read as a DataTable of database names. An empty
        ' list makes this index raise, and the load ends through OnErr.
        Dim dbtb As DataTable = tmpDBList(0)
        If dbtb.Rows.Count = 0 Then Exit Sub
        Dim tmpNode, tmpAcctNode, tmpCorpNode As TreeNode
        For i As Integer = 0 To dbtb.Rows.Count - 1
            tmpAcctNode = New TreeNode
            tmpAcctNode.Text = dbtb.Rows(i).Item(0)
            tmpAcctNode.Tag = dbtb.Rows(i).Item(0)
            TVItems.Nodes.Add(tmpAcctNode)
            ' Set before OnLoadCorp, which builds its connection from mDBName and leaves the
            ' shared client on that database for OnLoadAcct.
            mDBName = dbtb.Rows(i).Item(0)
            tmpCorp = OnLoadCorp()
            If Not IsNothing(tmpCorp) AndAlso tmpCorp.Rows.Count <> 0 Then
                For J As Integer = 0 To tmpCorp.Rows.Count - 1
                    tmpCorpNode = New TreeNode
                    ' The Tag keeps only the unit name, so later code recovers pk_corp from the
                    ' text before the pipe.
                    tmpCorpNode.Text = tmpCorp.Rows(J).Item(2) & "|" & tmpCorp.Rows(J).Item(1)     'pk_corp|unitname
                    tmpCorpNode.Tag = tmpCorp.Rows(J).Item(1)
                    tmpAcctNode.Nodes.Add(tmpCorpNode)

                    ' OnLoadAcct filters books by m_PK_Corp, so it must be updated for each
                    ' company before that call.
                    m_PK_Corp = tmpCorp.Rows(J).Item(2)
                    tmpData = OnLoadAcct()
                    If Not IsNothing(tmpData) AndAlso tmpData.Rows.Count <> 0 Then
                        tmpData.TableName = "AcctData"
                        For K As Integer = 0 To tmpData.Rows.Count - 1
                            tmpNode = New TreeNode
                            tmpNode.Text = tmpData.Rows(K).Item(1)
                            ' Book nodes are the only nodes tagged with a DataRow. The counting,
                            ' selection and export walks all recognise books by this tag type.
                            tmpNode.Tag = tmpData.Rows(K)
                            tmpCorpNode.Nodes.Add(tmpNode)
                        Next
                    End If
                Next
            End If
        Next
        Call OnSelectFristAcct(TVItems)

        Exit Sub
OnErr:
    End Sub

    ''' <summary>
    ''' Acts only on book nodes and takes the database name from the book's grandparent node. Errors
    ''' are reported in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo OnErr
        If e.Tag.GetType Is GetType(DataRow) Then '账套节点
            vAcct = e.Tag
            mDBName = e.Parent.Parent.Text
            ' A book node's text is the book name from OnLoadAcct. Without a pipe, the whole text
            ' becomes the company name and m_PK_Corp keeps its previous value.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))                                     '加载公司名称
                m_PK_Corp = Trim(Split(e.Text, "|")(0))
            Else
                sCompanyName = Trim(e.Text)
            End If
            ' vAcct must already be assigned, because OnLoadYear reads its start period column.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)       '初始化月份列表
        Else
        End If
        Exit Sub
OnErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Connects to the server's master database and returns CommLib's database list, whose first
    ''' item is expected to be a DataTable of names. It returns an empty list when neither a server
    ''' name nor an IP is entered, or when an error is raised after the message is shown.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList

        On Error GoTo OnErr
        Dim tmp As New ArrayList
        OnLoadDB = tmp
        If cobServer.Text = "" And txtIP.Text = "" Then Exit Function
        Dim sConn As String
        ' bolConWithServer selects the server-name form of the connection; otherwise the IP,
        ' instance and port are used. The same choice recurs wherever a connection is built.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn

        tmp = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "BD_CORP", 0)
        If tmp.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return tmp
OnErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns the companies with account data in mDBName, or Nothing when mDBName is empty, no
    ''' rows match or an error occurs.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo OnErr
        Dim tmp As DataTable = Nothing
        Dim sql As String
        If mDBName = "" Then Exit Function
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' The connection and the database name, joined by two pipes, are stored in the base field
        ' m_GetTableConn.
        m_GetTableConn = m_sConn & "||" & mDBName

        ' Column order matters: OnLoadTree reads unitname at index 1 and pk_corp at index 2.
        sql = "Select unitcode , unitname , pk_corp , fathercorp"
        sql = sql & " from " & fn_TBName("bd_corp", "")      '公司档案
        sql = sql & " where ishasaccount = 'Y'"
        sql = sql & " and dr=0"
        sql = sql & " order by 1"
        ' Switching the shared client here leaves it on this database for the OnLoadAcct call that
        ' follows in OnLoadTree.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        tmp = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(tmp) AndAlso tmp.Rows.Count <> 0 Then
            Return tmp
        End If
        Exit Function
OnErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Example: with mDBName 'DB1', fn_TBName("bd_accsubj", "a") gives 'DB1.bd_accsubj a' on Oracle
    ''' and 'bd_accsubj a' on SQL Server or DB2. Some callers pass the alias inside sTableName; this
    ''' gives the same text, since the name is only trimmed and prefixed.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        '说明：Oracle帐套数据库下在表名前加入帐套名
        'sTableName:表名,    sAliasName:简写
        Dim sTmp As String

        sTableName = Trim(sTableName)
        sTmp = ""
        Select Case m_DataBaseType
            Case eDataBaseType.eDB_SQLServer : sTmp = sTableName
            Case eDataBaseType.eDB_SQLServer : sTmp = sTableName
            Case eDataBaseType.eDB_Oracle : sTmp = mDBName & "." & sTableName
            Case eDataBaseType.eDB_DB2 : sTmp = sTableName
        End Select
        If sAliasName <> "" Then sTmp = sTmp & " " & sAliasName
        Return sTmp
    End Function

    ''' <summary>
    ''' Lists started books whose organisation belongs to m_PK_Corp, using whatever database the
    ''' shared client points to. Returns Nothing when none are found or an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        '加载公司的账套信息
        On Error GoTo OnErr
        Dim sql As String
        Dim tmp As DataTable = Nothing

        ' Column positions are relied on elsewhere: index 1 becomes the book node's text, and
        ' index 5 is read by OnLoadYear.
        sql = "Select g.glorgbookcode"            '账套编码
        sql = sql & ",g.glorgbookname"            '账套名称
        sql = sql & ",g.pk_glorgbook"
        sql = sql & ",b.pk_main_currtype"         '主本位币
        sql = sql & ",b.pk_accperiodscheme"
        sql = sql & ",g.pk_startaccperiod"        '启用期间ID
        sql = sql & ",b.pk_subjscheme"
        sql = sql & " from " & fn_TBName("bd_glorgbook", "g")
        sql = sql & " , " & fn_TBName("bd_glorg", "o")
        sql = sql & " , " & fn_TBName("bd_glbook", "b")
        sql = sql & " where g.pk_glorg = o.pk_glorg"
        sql = sql & " and g.pk_glbook = b.pk_glbook"
        sql = sql & " and o.pk_entityorg = '" & Replace(m_PK_Corp, "'", "''") & "'"
        sql = sql & " and g.dr = 0 "
        sql = sql & " and g.isstartuse = 'Y'"   '启用状态为 是的
        sql = sql & " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        tmp = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(tmp) AndAlso tmp.Rows.Count <> 0 Then
            Return tmp
        End If
        Exit Function
OnErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Fills the year range from bd_accperiod. The base is called first with zeros, then again with
    ''' the minimum and maximum found; when nothing is found, both stay zero.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '加载年度
        On Error GoTo OnErr
        MyBase.OnLoadYear(0, 0)
        Dim sql As String
        Dim iMin As Integer
        Dim iMax As Integer
        Dim tmp As DataTable = Nothing
        MyBase.sCompanyName = Me.sCompanyName
        m_PK_StartAccPeriod = vAcct(5) '账套启用期间
        ' The client is on the database loaded, clicked or exported last, so it is set to the book's.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' MIN and MAX without GROUP BY return one row covering every period row in the database,
        ' not only this book's. NULL results raise on the Integer assignment and are reported
        ' through OnErr.
        sql = "select min(p.periodyear),max(p.periodyear) "
        sql = sql & " from " & fn_TBName("bd_accperiod", "p")
        sql = sql & " where 1=1"
        sql = sql & " and p.dr=0"
        sql = sql & " order by 2"
        mFormInfo.MyP8Client.CommandText = sql
        tmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmp) OrElse tmp.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMin = tmp.Rows(0).Item(0)                              '会计期间起止年份
            ' m_PK_AccPeriod receives the minimum year value from this row.
            m_PK_AccPeriod = tmp.Rows(0).Item(0)
            iMax = tmp.Rows(tmp.Rows.Count - 1).Item(1)
        End If
        MyBase.OnLoadYear(iMin, iMax)
        Exit Function
OnErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns a two-item list, with the month count at index 0 and the quarter count at index 1;
    ''' OnGetSetp adds these up for each year.
    ''' </summary>
    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        Dim BegMonth, EndMonth, work As Integer
        OnGetPeriodCount = New ArrayList
        Dim TmpMonthCount As Integer = 0
        Dim TmpQuarterCount As Integer = 0
        EndMonth = mFormInfo.iBegYear
        If work <= 0 Then work = 12
        For iBegMonth As Integer = 0 To work - BegMonth
            TmpMonthCount = TmpMonthCount + 1
        Next
        TmpQuarterCount = Ceiling((work - BegMonth) / 3)
        OnGetPeriodCount.Add(TmpMonthCount)
        OnGetPeriodCount.Add(TmpQuarterCount)
    End Function

    ''' <summary>
    ''' Passes the distinct months in bd_accperiodmonth to the base in query order, or Nothing when
    ''' none exist. The base is first called with Nothing.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo OnErr
        MyBase.OnLoadPeriod(Nothing)
        Dim sql As String
        Dim tmpData As DataTable = Nothing
        Dim tmp As New ArrayList
        sql = "select distinct month "
        sql = sql & " from " & fn_TBName("bd_accperiodmonth", "")
        sql = sql & " where 1=1"
        sql = sql & " and dr=0"
        sql = sql & " order by 1"   '排序方式也有不同 一些需要月在前面  另外一些为日在前面
        mFormInfo.MyP8Client.CommandText = sql
        tmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpData) OrElse tmpData.Rows.Count = 0 Then
            tmp = Nothing
        Else
            For i As Integer = 0 To tmpData.Rows.Count - 1
                tmp.Add(tmpData.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(tmp)
        Exit Function
OnErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Collects the grandparent database name of every checked book, once per book. A database
    ''' holding two checked books therefore appears twice.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        For Each TN As TreeNode In e.Nodes
            If TN.Checked AndAlso TN.Nodes.Count = 0 AndAlso TN.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(TN.Parent.Parent.Text)
            Else
                GetTranTable(TN, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' The dbname argument is ignored; the list built by GetTranTable is passed instead.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        '只处理选定帐套所在的数据库
        Dim TmpdbArr As New ArrayList
        Call GetTranTable(TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub

    ''' <summary>
    ''' Walks the tree like OnGetAcctCount and runs the whole export for each checked book through
    ''' iniTranPar, in tree order. The Boolean result reflects only books found directly under e.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each TN As TreeNode In e.Nodes
            If TN.Checked AndAlso TN.Nodes.Count = 0 AndAlso TN.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(TN)

            Else
                Call GetNode(TN)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points every shared field at one book before the batch runs: the book row, the database, the
    ''' company key from the parent node's text before the pipe, the company names, and a connection
    ''' to that database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = e.Parent.Parent.Text
        m_PK_Corp = Trim(Split(e.Parent.Text, "|")(0))
        ' The base company name gets the full book text, while this form's sCompanyName gets the
        ' part after a pipe, if there is one.
        MyBase.sCompanyName = e.Text
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))                                     '加载公司名称
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Starts the export on a background worker and returns at once. If OnCheckInput fails, it
    ''' exits before the form is disabled.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        Else
            EnableTranStatus(False)                         '设置窗体的按钮等的状态
            TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, AviType.iCopy)
            AddHandler TranPgr.DoWork, AddressOf WorkProc
            AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
            ' The progress total comes from ProgStepManage.GetStep for this form.
            TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
            mFormInfo.TranPgr = TranPgr
            TranPgr.RunWorkerAsync()
        End If
    End Function

    ''' <summary>
    ''' Runs on the worker thread. An exception's message is put in e.Result for CompleteProc, and
    ''' the progress display is disposed whether or not the export failed.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        '后台导出线程
        Try
            Call GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        '后台处理完成回调函数,包括取消和异常中止
        EnableTranStatus(True)
        ' A result that is not Nothing means WorkProc caught an exception: the message is shown
        ' and OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Call OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' True when the given file type is among the types selected for export; each step in
    ''' OnMyTranProc is gated on this check.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Exports one book: writes the define file, then runs the selected finance steps in order
    ''' (period, partner category, partner, subject, balance, voucher), each adding progress steps.
    ''' The year, period range and path are read from the base once, so all steps share them.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo OnErr
        Dim bolOK As Boolean = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1
        bolOK = False

        TranPgr.SetTipText("正在创建主文件...")
        ' The period count passed is inclusive: periods 3 to 5 give 5 - 3 + 1 = 3. If this fails,
        ' the function exits with the default False before any progress step is added.
        If mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, s, 0, 0, "", "") = False Then
            Exit Function
        End If

        TranPgr.AddStep()       '建立主文件 步长开始
        '生成账套导出信息
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then GoTo OnOK                            '生成账套期间档案                  -1
            End If

            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then GoTo OnOK                       '生成往来单位分类                  -2
            End If

            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then GoTo OnOK                           '生成往来单位档案                  -2
            End If

            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then GoTo OnOK                           '科目节点及科目属性导出          -3
            End If

            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then GoTo OnOK                             '科目余额表导出                  -4
            End If

            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo OnOK
            End If

        End If

        Call mExportClass.OnExportOK()
        Return True
' Every step that fails or sees the progress stopped jumps here, so a partial or cancelled run
' skips OnExportOK and returns False. A raised error reaches OnErr and also returns False. A
' failed define file exits earlier with False, before OnExportOK.
OnOK:
        Return bolOK

OnErr:
        ' The error text is logged under the temporary export path.
        Call CommLib.clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Return bolOK
    End Function


    ''' <summary>
    ''' Exports twelve monthly periods for CurYear. Returns False when the export fails or a stop
    ''' was requested after it; only success adds a progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        '期间档案
        Dim sql As String = ""
        Dim bolOK As Boolean = False
        sql = ""
        If Not mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
        Else
            If TranPgr.Stoped Then GoTo OnOK '处理是否中断
            TranPgr.AddStep()
            Return True
        End If
OnOK:
        Return bolOK
    End Function

    Private Function OnTranProjectType() As Boolean
        '往来单位分类        类别编码 档案类型
        Dim sql As String = ""
        Dim bolOK As Boolean = False
        ' iMaxProjectCount is also set in OnMyTranProc, so the account, balance and voucher steps
        ' pass 1 even when this step is not selected.
        iMaxProjectCount = 1
        ' A constant single row holding category code WL, which OnTranProject's partner rows also
        ' carry, and its name. Oracle requires FROM dual for a SELECT of constants; the other
        ' databases get the query without a FROM clause.
        sql = "select 'WL'" & ",'往来单位'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sql = sql & " from dual"
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") Then
        Else
            If TranPgr.Stoped Then GoTo OnOK '处理是否中断
            TranPgr.AddStep()
            Return True
        End If
OnOK:
        Return bolOK
    End Function

    Private Function OnTranProject() As Boolean
        '往来单位档案
        Dim sql As String = ""
        Dim bolOK As Boolean = False

        ' Each row holds WL, code, name, an empty column and two ones, tying every partner to the
        ' category written by OnTranProjectType.
        sql = "SELECT distinct 'WL'"
        sql = sql & ",custcode"               '编码
        sql = sql & ",custname"               '名称
        sql = sql & ",'',1,1 "
        sql = sql & " FROM  " & fn_TBName("bd_cubasdoc", "")
        '加入判断  pk_corp 为集团或为空的往来单位也要捞出
        sql = sql & " where (pk_corp = '" & Replace(m_PK_Corp, "'", "''") & "' or pk_corp ='0001' or pk_corp= '')"
        sql = sql & " and   dr = 0"

        ' The UNION ALL adds one placeholder partner whose code and name are both the missing-code
        ' text. OnTranGLBal writes the same text when a balance row lacks a partner code, so such
        ' rows still match a partner.
        sql = sql & " union all"
        sql = sql & " SELECT distinct 'WL'"
        sql = sql & ",'往来单位代码丢失'"        '编码
        sql = sql & ",'往来单位代码丢失'"        '名称
        sql = sql & ",'',1,1 "

        ' For the placeholder row, Oracle reads from dual and DB2 from bd_corp, where DISTINCT
        ' reduces its many rows to one; SQL Server needs no FROM clause.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sql = sql & " FROM  dual"
        ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
            sql = sql & " FROM  " & fn_TBName("bd_corp", "")
        End If
        sql = sql & " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") Then
        Else
            If TranPgr.Stoped Then GoTo OnOK '处理是否中断
            TranPgr.AddStep()
            Return True
        End If
OnOK:
        Return bolOK
    End Function

    Private Function OnTranAccount() As Boolean
        '会计科目
        Dim sql As String = ""
        Dim bolOK As Boolean = False

        sql = "SELECT distinct a.subjcode"
        sql = sql & ",a.subjname"
        sql = sql & ",t.typeindex"
        ' Direction is 1 when balanorient is 1 and -1 otherwise; OnTranGLBal applies the same sign
        ' rule to balances.
        sql = sql & ",case when a.balanorient = 1 then 1 else -1 end"

        ' Correlated subquery: gives 1 when any auxiliary entry of the subject has TABLEPKNAME
        ' 'pk_cubasdoc', 0 when entries exist but none do, and NULL when the subject has no
        ' entries.
        sql = sql & ",(select max(case  when i.TABLEPKNAME='pk_cubasdoc' then 1 else 0 end) fIsCust"
        sql = sql & " from " & fn_TBName("bd_subjass s")
        sql = sql & " , " & fn_TBName("bd_bdinfo i")
        sql = sql & " where s.pk_bdinfo = i.pk_bdinfo"
        sql = sql & " and a.pk_accsubj = s.pk_accsubj"
        sql = sql & " group by s.pk_accsubj"
        sql = sql & ")"


        sql = sql & " FROM " & fn_TBName("bd_accsubj", "a")
        sql = sql & ", " & fn_TBName("bd_subjtype", "t")
        sql = sql & " where a.PK_CORP = '" & Replace(m_PK_Corp, "'", "''") & "'"
        sql = sql & " and   a.dr = 0"
        sql = sql & " and   a.pk_subjtype = t.pk_subjtype"
        sql = sql & " Order by 1"

        ' iMaxProjectCount, set to 1 in OnMyTranProc, is passed as the project count.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") Then
        Else
            If TranPgr.Stoped Then GoTo OnOK '处理是否中断
            TranPgr.AddStep()
            Return True
        End If
OnOK:
        Return bolOK
    End Function

    ''' <summary>
    ''' Exports subject balances in one of two ways, chosen by CommLib.clsFormExpand.OnIsZZGLBal.
    ''' Every query is limited to m_PK_Corp and CurYear.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        '科目余额   按月归集
        Dim sql As String = ""
        Dim bolOK As Boolean = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then  '是否只能导出最终科目
            sql = "SELECT distinct p.subjcode,''"
            ' Each parent subject p sums the balances of every subject a whose code starts with
            ' p's code, p itself included, and the sum is signed by p's direction. Example: debits
            ' of 500 and credits of 200 give 300 when balanorient is 1, and -300 otherwise.
            sql = sql & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
            sql = sql & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
            sql = sql & " FROM " & fn_TBName("bd_accsubj", "a")
            sql = sql & " ," & fn_TBName("bd_accsubj", "p")
            sql = sql & " ," & fn_TBName("gl_balance", "b")
            sql = sql & " where a.PK_CORP = '" & Replace(m_PK_Corp, "'", "''") & "'"
            sql = sql & " and p.PK_CORP = a.PK_CORP"
            sql = sql & " and b.PK_CORP = a.PK_CORP"
            sql = sql & " and a.pk_accsubj = b.pk_accsubj"
            ' Prefix match in each dialect: '+' concatenation on SQL Server, '||' on Oracle, and a
            ' substring of p's code length on DB2. For instance, p '1122' matches a '112201'.
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                sql = sql & " and a.subjcode Like p.subjcode + '%'"
            ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
                sql = sql & " and a.subjcode Like p.subjcode || '%'"
            ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
                sql = sql & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
            End If

            ' Year and periods are compared as zero-padded text, so period 3 becomes '03' and
            ' sorts below '10', as the numbers do.
            sql = sql & " and b.year = '" & Format(CurYear, "0000") & "'"
            sql = sql & " and b.period >= '" & Format(BegPeriod, "00") & "'"
            sql = sql & " and b.period <= '" & Format(EndPeriod, "00") & "'"
            sql = sql & " and b.dr = 0"
            sql = sql & " group by p.pk_accsubj,p.subjcode,p.balanorient"
            ' Runs one export per period in range, passing False for the first and True for the
            ' rest, with a progress step after each. A failure or stop exits with False.
            For i = BegPeriod To EndPeriod
                sql = ""
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, False, 1, "") Then GoTo OnOK

                    If TranPgr.Stoped Then GoTo OnOK  '处理是否中断
                    TranPgr.AddStep()
                Else
                    If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, True, 1, "") Then GoTo OnOK

                    If TranPgr.Stoped Then GoTo OnOK  '处理是否中断
                    TranPgr.AddStep()
                End If
            Next
        Else
            ' Opening balances: the same prefix roll-up, but over periods before BegPeriod (for
            ' example '01' to '03' when BegPeriod is 4), with an empty partner column.
            sql = "SELECT distinct p.subjcode,''"
            sql = sql & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
            sql = sql & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
            sql = sql & " FROM " & fn_TBName("bd_accsubj", "a")
            sql = sql & " ," & fn_TBName("bd_accsubj", "p")
            sql = sql & " ," & fn_TBName("gl_balance", "b")
            sql = sql & " where a.PK_CORP = '" & Replace(m_PK_Corp, "'", "''") & "'"
            sql = sql & " and p.PK_CORP = a.PK_CORP"
            sql = sql & " and b.PK_CORP = a.PK_CORP"
            sql = sql & " and a.pk_accsubj = b.pk_accsubj"

            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                sql = sql & " and a.subjcode Like p.subjcode + '%'"
            ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
                sql = sql & " and a.subjcode Like p.subjcode || '%'"
            ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
                sql = sql & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
            End If

            sql = sql & " and b.year = '" & Format(CurYear, "0000") & "'"
            sql = sql & " and b.period < '" & Format(BegPeriod, "00") & "'"
            sql = sql & " and b.dr = 0"
            sql = sql & " group by p.pk_accsubj,p.subjcode,p.balanorient"

            '满足节点属性是某一个档案的   否则往外面捞出来的科目为一笔
            '此时需要寻找每个月的科目对应的辅助核算项目
            sql = sql & vbCrLf
            ' The second half gives totals per subject and partner code, without prefix roll-up,
            ' for balance rows whose auxiliary value is of the pk_cubasdoc kind. A NULL code
            ' becomes the placeholder text that OnTranProject exports.
            sql = sql & " UNION ALL "
            sql = sql & " SELECT a.subjcode"
            sql = sql & " ,case when f.valuecode is null then '往来单位代码丢失' else f.valuecode end"
            sql = sql & " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
            sql = sql & " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
            sql = sql & " FROM " & fn_TBName("bd_accsubj", "a")
            sql = sql & " ," & fn_TBName("gl_balance", "b")
            sql = sql & " ," & fn_TBName("gl_freevalue", "") & " f"
            sql = sql & " ," & fn_TBName("bd_bdinfo", "") & " i"
            sql = sql & " where a.PK_CORP = '" & Replace(m_PK_Corp, "'", "''") & "'"
            sql = sql & " and b.PK_CORP = a.PK_CORP"
            sql = sql & " and i.TABLEPKNAME='pk_cubasdoc'"
            sql = sql & " and a.pk_accsubj = b.pk_accsubj"
            sql = sql & " and b.assid = f.freevalueid"
            sql = sql & " and f.checktype = i.pk_bdinfo"
            sql = sql & " and b.year = '" & Format(CurYear, "0000") & "'"
            sql = sql & " and b.period < '" & Format(BegPeriod, "00") & "'"
            sql = sql & " and b.dr = 0"
            sql = sql & " group by a.pk_accsubj,a.subjcode,a.balanorient,f.valuecode"
            ' Ordering by subject and then partner code keeps each subject's rows together.
            sql = sql & " Order By 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") Then GoTo OnOK
            If TranPgr.Stoped Then GoTo OnOK
            TranPgr.AddStep()
        End If
        ' Both branches reach this line only when every export succeeded and no stop was
        ' requested.
        Return True
OnOK:
        Return bolOK
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        Dim bolOK As Boolean = False
        ' The first column is always NULL.
        sql = "SELECT case when 1=1 then NULL else 0 end"
        sql = sql & ",v.prepareddate"
        sql = sql & ",v.period"
        sql = sql & ",t.vouchtypename"
        sql = sql & ",v.no"
        sql = sql & ",v.attachment"
        sql = sql & ",a.subjcode"

        '凭证分录的往来单位
        sql = sql & ",(select f.valuecode "
        sql = sql & " from " & fn_TBName("gl_freevalue", "f")
        sql = sql & ", " & fn_TBName("bd_bdinfo", "i")
        ' Correlated per detail line through d.assid: returns the partner code of the line's
        ' auxiliary value, or NULL when the line has none.
        sql = sql & " where f.freevalueid = d.assid"
        sql = sql & " and f.checktype = i.pk_bdinfo"
        sql = sql & " and i.TABLEPKNAME='pk_cubasdoc' "
        sql = sql & " and f.dr=0"
        sql = sql & ")"


        sql = sql & ",d.explanation"
        sql = sql & ",d.localdebitamount"
        sql = sql & ",d.localcreditamount"
        sql = sql & ",d.debitquantity"
        sql = sql & ",d.creditquantity"
        sql = sql & ",1"

        sql = sql & " FROM " & fn_TBName("gl_voucher", "v")
        sql = sql & ", " & fn_TBName("gl_detail", "d")
        sql = sql & ", " & fn_TBName("bd_voucherType", "t")
        sql = sql & ", " & fn_TBName("bd_accsubj", "a")
        sql = sql & " where v.pk_corp ='" & Replace(m_PK_Corp, "'", "''") & "'"
        ' The year is compared unpadded, which matches the four-digit text of a four-digit year.
        ' Periods are zero-padded as in OnTranGLBal, and the range is inclusive.
        sql = sql & " and v.year = '" & CurYear & "'"
        sql = sql & " and v.period between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Vouchers of kinds 2 and 255, discarded vouchers, and rows whose dr is not 0 are left
        ' out.
        sql = sql & " and v.voucherkind <> 2 "
        sql = sql & " and v.voucherkind <> 255 "
        sql = sql & " and v.DISCARDFLAG='N'"
        sql = sql & " and v.dr=0"
        sql = sql & " and d.dr=0"
        sql = sql & " and v.pk_voucher = d.pk_voucher"

        sql = sql & " and v.pk_vouchertype = t.pk_vouchertype"
        sql = sql & " and d.pk_accsubj = a.pk_accsubj"


        ' Ordering by voucher key and then detail key keeps each voucher's lines together, in key
        ' order.
        sql = sql & " order by v.pk_voucher,d.pk_detail"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, TranPgr, False, iMaxProjectCount, "") Then
        Else
            ' A requested stop returns False even though the export succeeded, so OnMyTranProc
            ' skips OnExportOK.
            If TranPgr.Stoped Then GoTo OnOK '处理是否中断
            TranPgr.AddStep()
            Return True
        End If
OnOK:
        Return bolOK
    End Function

End Class
