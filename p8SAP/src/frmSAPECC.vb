' Exports data from database tables named T000, T001, T004, SKB1, FAGLFLEXT, BSIS, MSEG and others
' into the export files of the shared export class. OnLoadTree fills a four-level tree of
' database, MANDT, T001 company row and T004 leaf, using OnLoadDB, OnLoadCorp, OnLoadComp and
' OnLoadAcct in that order. Selecting or checking a leaf copies its MANDT, BUKRS, KTOPL and SAKLN
' into form fields and rebuilds the connection string. OnTranProc walks the checked leaves, loads
' each one's fields through iniTranPar and calls OnTranBatch, while OnMyTranProc runs the selected
' OnTran* steps in a fixed order. Every table name goes through fn_TBName, so OnLoadCorp must set
' m_Owner before any query, and fn_Right and fn_ToDate switch SQL syntax by database type.
Imports CommLib
Imports CommLib.DBExpand

Public Class frmSAPECC
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base class in OnP8Start. Its MyP8Client is the single connection
    ''' object every query here runs through, so each method that sets ConnectionString or
    ''' CommandText changes it for whatever runs next.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Private m_vBegDate() As Date
    Private m_sConn As String = ""
    ''' <summary>
    ''' Set only in OnLoadCorp and read by fn_TBName for every table name.
    ''' </summary>
    Private m_Owner As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Selection keys for the current leaf, filled in OnLoadTree, OnLoadTreeItem and iniTranPar and
    ''' pasted as quoted literals into the WHERE clauses of the export queries; m_SPRAS is set in
    ''' OnLoadAcct.
    ''' </summary>
    Private m_MANDT As String
    Private m_BUKRS As String
    Private m_KTOPL As String
    Private m_SPRAS As String
    ''' <summary>
    ''' Count of right-hand characters fn_Right keeps from account numbers, taken from the leaf
    ''' row's SAKLN with a floor of 10, so 6 becomes 10 and 12 stays 12.
    ''' </summary>
    Private m_SAKLN As Long
    ''' <summary>
    ''' Index chosen in CmbType: 0 sends the voucher export to OnTranGLVoucher, any other value to
    ''' OnTranGLVoucher1.
    ''' </summary>
    Private mTypePos As Integer

    '公司名称
    Private sCorp As String = ""
    Private m_PK_Corp As String = ""
    Private m_PK_Glorg As String = ""
    Private m_PK_Acct As String = ""
    ''' <summary>
    ''' Row from the table named AcctData; its Item(1) is the SAKLN value read into m_SAKLN.
    ''' </summary>
    Private vAcct As DataRow '当前选择科目item
    ''' <summary>
    ''' Progress window created in OnTranProc; each export step advances it with xAddStep and
    ''' returns early when xStoped reports a cancel, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing

    ''' <summary>
    ''' Year and period range copied from the base-class selection at the start of OnMyTranProc; the
    ''' queries compare periods as two-digit text, so period 3 becomes '03'.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod, EndPeriod As Integer
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Passed to xExport_ToFile along with the account, balance and voucher queries so the file
    ''' layout matches the blank project columns those queries add.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Loop counter shared by OnTranAccount, OnTranGLBal and OnTranGLVoucher; OnTranGLVoucher1
    ''' declares its own i, which hides this one.
    ''' </summary>
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    Private TmpData As DataTable
    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private m_PK_GlorgBook As String
    Private m_PK_Main_CurrType As String
    Private m_PK_AccPeriodScheme As String
    Private m_PK_StartAccPeriod As String
    Private m_StartAccYear As String
    Private m_PK_SubjScheme As String
    Private m_PK_AccPeriod As String
    Private sBD_Accsubj As String

    Public Sub New()

        MyBase.new()
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Calls the base start once with Nothing, then fills mFormInfo with the database types,
    ''' collect type and export groups this form offers and calls it again, so the base sees the
    ''' final settings on the second call. Oracle is the default type, and the first voucher mode is
    ''' selected.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_ODBC_Dns, DBExpand.eDataBaseType.eDB_DB2}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
        Me.CmbType.SelectedIndex = 0
        mTypePos = 0
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean


    End Function

    ''' <summary>
    ''' Hands the base a new empty list on each call.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        ' Any run-time error jumps to L2, shows the message and leaves through L1, so a failure
        ' leaves the tree as far as it was built.
        On Error GoTo L2
        Dim MyItem As TreeNode
        Dim CompItem As TreeNode
        Dim AcctItem As TreeNode
        Dim AccsubjItem As TreeNode
        Dim tmpData, AcctData, CompData As DataTable

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim sDeskSrc, sSAPSource As String
        sDeskSrc = "" : sSAPSource = ""
        ' Reads the saved link for this database type from the config; only when nothing is saved
        ' is the nls_lang variable checked.
        DBExpand.xReadSystemProFileWithComment(ConfigData, "数据链接", DBExpand.xGetDatabaseTypeName(m_DataBaseType), sDeskSrc, sSAPSource)
        If sDeskSrc = "" Then
            Dim bl As Boolean
            If Environment.GetEnvironmentVariable("nls_lang") Is Nothing Then
                bl = False
            Else
                ' True when nls_lang has at least two dot-separated parts and the second,
                ' upper-cased, equals WE8DEC; for example 'X_Y.we8dec' splits into two parts and
                ' matches, while a value without a dot gives UBound 0 and fails. AndAlso keeps
                ' index 1 from being read when there is only one part.
                bl = (UBound(Split(Environment.GetEnvironmentVariable("nls_lang"), ".")) >= 1 AndAlso Split(Environment.GetEnvironmentVariable("nls_lang"), ".")(1).ToUpper = "WE8DEC")
            End If


            If bl Then
                DBExpand.xSetOracleLinkType(DBExpand.eOracleLinkType.odp)
            End If
        End If

        ' A new client for each load; OnLoadDB sets its connection string before the first query.
        mFormInfo.MyP8Client = New CommLib.P8Client(mFormInfo.eDataBaseType)
        Dim DbArray As ArrayList '存放所有可选择的目录
        ' OnLoadDB returns an ArrayList whose first item is a DataTable of database names; only
        ' that first table is read.
        DbArray = OnLoadDB()

        Dim DBData As DataTable
        If DbArray.Count > 0 Then
            DBData = DbArray(0)
        Else
            Exit Sub
        End If
        If DBData.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim rCount, cCount, iCount, iMaxCount As Integer
        For rCount = 0 To DBData.Rows.Count - 1
            MyItem = TVItems.Nodes.Add(DBData.Rows(rCount).Item(0))
            MyItem.Tag = DBData.Rows(rCount).Item(0)
            ' mDBName must be set before OnLoadCorp, which builds m_sConn and m_Owner from it;
            ' OnLoadComp and OnLoadAcct then reuse that connection and owner, so the three calls
            ' keep this order. An empty or missing result from any of them ends the whole load.
            mDBName = DBData.Rows(rCount).Item(0)
            CompData = OnLoadCorp()
            If IsNothing(CompData) OrElse CompData.Rows.Count = 0 Then
                Exit Sub
            End If
            tmpData = OnLoadComp()
            If IsNothing(tmpData) OrElse tmpData.Rows.Count = 0 Then
                Exit Sub
            End If
            AcctData = OnLoadAcct()
            If IsNothing(AcctData) OrElse AcctData.Rows.Count = 0 Then
                Exit Sub
            End If
            AcctData.TableName = "AcctData"
            ' CompData columns are 0 MANDT and 1 the 'MANDT(MTEXT)' label. The node's Tag keeps
            ' the bare MANDT, which OnLoadTreeItem and iniTranPar read back through
            ' Parent.Parent.Tag.
            For cCount = 0 To CompData.Rows.Count - 1
                CompItem = MyItem.Nodes.Add(CompData.Rows(cCount).Item(1))
                CompItem.Tag = CompData.Rows(cCount).Item(0)
                CompItem.Text = CompData.Rows(cCount).Item(1)
                m_MANDT = CompData.Rows(cCount).Item(0)
                For iCount = 0 To tmpData.Rows.Count - 1
                    ' tmpData holds every T001 row of the database, so rows are filtered to the
                    ' current MANDT in column 4. The whole DataRow goes into Tag so that BUKRS
                    ' (column 0) and KTOPL (column 2) can be read back from the leaf.
                    If tmpData.Rows(iCount).Item(4) = m_MANDT Then
                        AcctItem = CompItem.Nodes.Add(tmpData.Rows(iCount).Item(1))
                        AcctItem.Tag = tmpData.Rows(iCount)
                        AcctItem.Text = tmpData.Rows(iCount).Item(1)
                        m_BUKRS = tmpData.Rows(iCount).Item(0)
                        m_KTOPL = tmpData.Rows(iCount).Item(2)
                        For iMaxCount = 0 To AcctData.Rows.Count - 1
                            ' A T004 row is kept when its MANDT and KTOPL match this company, or
                            ' when both are blank, which is the placeholder row OnLoadAcct builds
                            ' when T004 cannot be read; every other row is skipped.
                            If AcctData.Rows(iMaxCount).Item(2) = m_MANDT AndAlso AcctData.Rows(iMaxCount).Item(0) = m_KTOPL Then

                            ElseIf AcctData.Rows(iMaxCount).Item(2) = "" AndAlso AcctData.Rows(iMaxCount).Item(0) = "" Then

                            Else
                                Continue For
                            End If
                            ' The placeholder row has no KTOPL of its own, so its leaf is named
                            ' after the company's KTOPL; a company with KTOPL 'ABCD' gets a leaf
                            ' 'ABCD' whose Tag is the blank row with SAKLN 10.
                            If AcctData.Rows(iMaxCount).Item(0) = "" Then
                                AccsubjItem = AcctItem.Nodes.Add(m_KTOPL)
                                AccsubjItem.Tag = AcctData.Rows(iMaxCount)
                            Else
                                AccsubjItem = AcctItem.Nodes.Add(AcctData.Rows(iMaxCount).Item(0))
                                AccsubjItem.Tag = AcctData.Rows(iMaxCount)
                            End If
                        Next
                    End If
                Next

            Next
            MyItem.Expand()
        Next
        ' The T001 company nodes sit at depth 2 (database 0, MANDT 1), which is the value given to
        ' iCompanyLevel before the first leaf is selected.
        iCompanyLevel = 2
        OnSelectFristAcct(TVItems)
L1:
        Exit Sub

L2:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        GoTo L1
    End Sub


    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0

        ' Only leaves whose Tag is a row of the table named AcctData act here; database, MANDT and
        ' company nodes are ignored. The leaf's ancestors supply the keys: the parent row gives
        ' KTOPL and BUKRS, the grandparent Tag the MANDT and the great-grandparent text the
        ' database name.
        If e.Tag.GetType Is GetType(DataRow) Then
            If DirectCast(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = e.Tag
                '得科目信息
                m_KTOPL = DirectCast(e.Parent.Tag, DataRow).Item(2)
                m_BUKRS = DirectCast(e.Parent.Tag, DataRow).Item(0)
                m_MANDT = e.Parent.Parent.Tag
                sCompanyName = e.Parent.Text
                mDBName = e.Parent.Parent.Parent.Text

                ' The connection string uses either the server combo alone or IP, instance and
                ' port, plus the user fields; OnLoadDB, OnLoadCorp and iniTranPar make the same
                ' choice.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If

                ' OnLoadYear reads vAcct, so vAcct must be assigned above before this call.
                Me.OnLoadYear(0, 0)
                Me.OnLoadPeriod(Nothing)

            End If
        Else
        End If
        Exit Sub
L0:
        MsgBox(Err.Description, vbCritical)
    End Sub
    ''' <summary>
    ''' Connects to the master database and asks xSQL_FindDB for the databases that hold table T000.
    ''' The empty list is assigned to the return value first, so an error that jumps to L0 still
    ''' returns an empty ArrayList, which OnLoadTree treats as nothing to load.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L0
        Dim tmpData As New ArrayList
        OnLoadDB = tmpData
        Dim sConntionString As String
        If bolConWithServer Then
            sConntionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConntionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConntionString
        tmpData = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "T000", 0)

        If tmpData.Count = 0 Then
            MsgBox("数据库不存在!", vbCritical)
        End If
        Return tmpData

L0:
        MsgBox(Err.Description, vbCritical)
        Return OnLoadDB
    End Function
    ''' <summary>
    ''' Builds m_sConn for mDBName, fixes m_Owner, then returns the T000 rows as MANDT plus a label,
    ''' sorted by MANDT. It returns Nothing when mDBName is empty, when no rows come back or after
    ''' an error. iniTranPar calls it only for its effect on the connection and the owner.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo L0
        Dim tmpData As System.Data.DataTable = Nothing, sSQL As String
        OnLoadCorp = tmpData
        If mDBName = "" Then Exit Function

        '创建连接
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' fn_TBName prefixes every table with m_Owner, so the owner must be set here before any
        ' other query. For Oracle and an ODBC data source the owner is the database name; otherwise it is the
        ' owner of T000 found in sysusers.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Dns Then
            m_Owner = mDBName
        Else
            sSQL = "select name from sysusers where uid in (select uid from sysobjects where name ='T000' and type ='U')"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            m_Owner = mFormInfo.MyP8Client.GetValue
        End If


        ' Concatenation uses || for Oracle and ODBC and + for the others; MANDT '100' with MTEXT
        ' 'Test' gives the label '100(Test)'.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Dns Then
            sSQL = "Select MANDT, MANDT || '(' || MTEXT || ')'"
        Else
            sSQL = "Select MANDT, MANDT + '(' + MTEXT + ')'"
        End If
        sSQL = sSQL & " from " & fn_TBName("T000")
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tmpData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tmpData) OrElse tmpData.Rows.Count = 0 Then
            Exit Function
        End If

        Return tmpData

L0:
        MsgBox(Err.Description, vbCritical)
        Return OnLoadCorp
    End Function

    ''' <summary>
    ''' Runs on the connection string OnLoadCorp left on MyP8Client, so it must follow OnLoadCorp.
    ''' OnLoadTree, OnLoadTreeItem and iniTranPar read the column order BUKRS, label, KTOPL, SPRAS,
    ''' MANDT by index.
    ''' </summary>
    Private Function OnLoadComp() As DataTable
        On Error GoTo L0
        Dim tmpData As System.Data.DataTable = Nothing, sSQL As String
        OnLoadComp = tmpData


        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Dns Then
            sSQL = "Select BUKRS , BUKRS || '(' || BUTXT || ')', KTOPL,SPRAS,MANDT"
        Else
            sSQL = "Select BUKRS , BUKRS + '(' + BUTXT + ')', KTOPL,SPRAS,MANDT"
        End If

        sSQL = sSQL & " from " & fn_TBName("T001")
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        tmpData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tmpData) OrElse tmpData.Rows.Count = 0 Then
            Exit Function
        End If

        Return tmpData

L0:
        MsgBox(Err.Description, vbCritical)
        Return OnLoadComp
    End Function

    ''' <summary>
    ''' Puts m_Owner and a dot before the trimmed name and adds an optional alias; with owner 'PRD',
    ''' fn_TBName("T134", "t") gives 'PRD.T134 t'. Some callers put the alias inside the name, as in
    ''' "KNB1 b", which gives 'PRD.KNB1 b' the same way.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = m_Owner & "." & sTableName
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Reads T004 as KTOPL, SAKLN, MANDT; OnLoadTree then names the table AcctData so the tree
    ''' leaves can be recognised by TableName.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim tmpData As New DataTable, sSQL As String
        Dim tmpItem As DataRow

        OnLoadAcct = tmpData
        ' m_SPRAS is a String, so this stores the text "1"; every text lookup in the export
        ' queries uses it as the SPRAS filter.
        m_SPRAS = 1

        sSQL = "Select KTOPL"
        sSQL = sSQL & ",SAKLN,MANDT"
        sSQL = sSQL & " from " & fn_TBName("T004")
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL

        ' From here on, errors no longer jump to L0; a failed T004 query is detected through
        ' Err.Number instead.
        On Error Resume Next
        tmpData = mFormInfo.MyP8Client.GetDataTable

        If Err.Number <> 0 Then
            ' Placeholder for when T004 cannot be read: one row with blank KTOPL and MANDT and
            ' SAKLN 10, which OnLoadTree attaches under every company.
            tmpData.Columns.Add("KTOPL")
            tmpData.Columns.Add("SAKLN")
            tmpData.Columns.Add("MANDT")
            tmpItem = tmpData.NewRow
            tmpItem.Item(0) = ""
            tmpItem.Item(1) = 10 '总帐科目长度
            tmpItem.Item(2) = ""
            tmpData.Rows.Add(tmpItem)
        End If

        If IsNothing(tmpData) OrElse tmpData.Rows.Count = 0 Then
            Exit Function
        End If
        OnLoadAcct = tmpData
        Exit Function


L0:
        MsgBox(Err.Description, vbCritical)
        Return OnLoadAcct
    End Function

    ''' <summary>
    ''' Clears the year list through the base call with 0, 0 and sets m_SAKLN from the selected
    ''' leaf. It then offers the years from 20 before to 5 after the current year. vAcct must
    ''' already be set, as OnLoadTreeItem does.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        m_SAKLN = Val(vAcct(1))
        If m_SAKLN < 10 Then
            m_SAKLN = 10
        End If
        iStartYear = Year(Today) - 20
        iEndYear = Year(Today) + 5
        MyBase.OnLoadYear(iStartYear, iEndYear)

    End Function
    ''' <summary>
    ''' Clears the list with Nothing, then offers periods 1 to 16, since the loop adds iCount + 1
    ''' for iCount 0 through 15.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim iCount As Integer
        MyBase.OnLoadPeriod(Nothing)

        Dim tmpArr As New ArrayList
        For iCount = 0 To 15
            tmpArr.Add(iCount + 1)
        Next
        MyBase.OnLoadPeriod(tmpArr)

    End Function

    '-----------------------------------------------------------------------------------------------
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        ' Depth-first walk that adds the database name, taken from the great-grandparent text, for
        ' each checked leaf with a DataRow Tag. A name is added once per checked leaf, so two
        ' checked leaves in one database add it twice. Unchecked and inner nodes are searched
        ' recursively.
        Dim item As TreeNode
        For Each item In e.Nodes

            If item.Checked AndAlso item.Nodes.Count = 0 AndAlso item.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(item.Parent.Parent.Parent.Text)
            Else
                Call GetTranTable(item, TmpdbArr)
            End If
        Next
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        ' The list handed to the base is rebuilt from the checked leaves of TVItems.
        Call GetTranTable(TVItems, TmpdbArr)

        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub

    ''' <summary>
    ''' Walks the tree depth first and runs iniTranPar for each checked AcctData leaf, so the export
    ''' runs once per checked leaf in tree order. Checked inner nodes are not exported themselves
    ''' but are searched like any other node.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim item As TreeNode
        For Each item In e.Nodes
            If item.Checked AndAlso item.Nodes.Count = 0 AndAlso item.Tag.GetType Is GetType(DataRow) AndAlso DirectCast(item.Tag, DataRow).Table.TableName = "AcctData" Then
                GetNode = True
                iniTranPar(item)
            Else
                Call GetNode(item)
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads the same keys as OnLoadTreeItem plus m_SAKLN, and calls OnLoadCorp so that MyP8Client
    ''' and m_Owner point at this leaf's database. It then calls the base OnTranBatch for the
    ''' export. OnLoadCorp has to come first, or the queries would keep the previous leaf's
    ''' connection and owner.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        m_SAKLN = Val(vAcct(1))
        If m_SAKLN < 10 Then m_SAKLN = 10
        '得科目信息
        m_KTOPL = DirectCast(e.Parent.Tag, DataRow).Item(2)
        m_BUKRS = DirectCast(e.Parent.Tag, DataRow).Item(0)
        m_MANDT = e.Parent.Parent.Tag
        sCompanyName = e.Parent.Text
        mDBName = e.Parent.Parent.Parent.Text

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' Sets m_Owner and the client's connection string for the selected database.
        Call OnLoadCorp()

        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates the single-bar progress window, hands it
    ''' to mFormInfo and sets its step count from clsProStep, all before GetNode exports each
    ''' checked leaf. OnTranBatchOK follows once every leaf has been handled.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim ProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp)

        Call GetNode(TVItems)

        Call OnTranBatchOK()
    End Function

    Private Sub CmbType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles CmbType.SelectedIndexChanged
        mTypePos = CmbType.SelectedIndex
    End Sub
    ''' <summary>
    ''' True when the file type is among those listed in mclsExportFileType.mArrExportFileType; the
    ''' enum value goes through Val before the lookup.
    ''' </summary>
    Function CheckExportFile(i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' ProjectType runs before Account, GLBal and GLVoucher because OnTranProjectType sets
    ''' iMaxProjectCount to 2, and those three size their blank project columns from it. It is
    ''' set to 2 here too, for runs without ProjectType.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        ' Any error jumps to L0, which logs the message under sTmpExportPath and returns False.
        On Error GoTo L0
        Dim bol As Boolean = False

        m_dbArr = Nothing


        ' Copies the base-class year, period range and export path into the fields the OnTran*
        ' methods read.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 2
        bol = False

        pAvi.xSetTipText("正在创建主文件...")
        ' Writes the main definition file first and gives it the period count; periods 3 to 5 give
        ' 5 - 3 + 1 = 3. If this fails, nothing else is exported.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, s) = False Then
            Return bol
        Else
            pAvi.xAddStep()
            ' Each step runs only when its file type is selected. A step that returns False, which
            ' includes a cancel, ends the whole export without OnExportOK.
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                    If mTypePos = 0 Then
                        If Not OnTranGLVoucher() Then Exit Function
                    Else
                        If Not OnTranGLVoucher1() Then Exit Function
                    End If
                End If
            End If

            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
                If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function

                If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) AndAlso Not OnTranIC_Buy() Then Exit Function

                If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) AndAlso Not OnTranIC_Sale() Then Exit Function

            End If

        End If

        mExportClass.OnExportOK()
        Return True

L0:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description)
        Return bol
    End Function
    'Note:按会计期间循环导出
    '注意，本函数内不写SQL语句，否则不易于多个系统的合并导出
    Private Function OnTranPeriod() As Boolean
        Dim tmpSql As String = ""

        ' Passes month periods, 12 of them for CurYear, to xExportPeriod with the shared client; a
        ' failure or a cancel returns False.
        OnTranPeriod = False

        '---------------------------------------------------------------------------

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True

    End Function

    'Note:导出项目分类
    Private Function OnTranProjectType() As Boolean
        Dim tmpSql As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 2

        ' Each half uses DISTINCT on constants, so it yields one row, ('C','KH') or ('S','GYS'),
        ' when KNB1 or LFB1 has any row for this MANDT and BUKRS, and no row otherwise.
        tmpSql = "SELECT distinct 'C'"
        tmpSql = tmpSql & ",'KH'  as kh"
        tmpSql = tmpSql & " FROM  " & fn_TBName("KNB1")
        tmpSql = tmpSql & " where MANDT = '" & m_MANDT & "'"
        tmpSql = tmpSql & " and BUKRS = '" & m_BUKRS & "'"

        tmpSql = tmpSql & " union all"
        tmpSql = tmpSql & " SELECT distinct 'S'"
        tmpSql = tmpSql & ",'GYS' as gys"
        tmpSql = tmpSql & " FROM  " & fn_TBName("LFB1")
        tmpSql = tmpSql & " where MANDT = '" & m_MANDT & "'"
        tmpSql = tmpSql & " and BUKRS = '" & m_BUKRS & "'"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()


        OnTranProjectType = True

    End Function

    '导出项目分帐套
    Private Function OnTranProject() As Boolean
        Dim tmpSql As String = ""

        OnTranProject = False

        ' Lists KNA1 entries that have a KNB1 row for this MANDT and BUKRS as type 'C' with KUNNR
        ' and NAME1. LFA1 entries with an LFB1 row follow as type 'S' with LIFNR, each padded with
        ' '' and two 1 columns. ORDER BY 1,2 sorts by type and then code, so all 'C' rows come
        ' before the 'S' rows.
        tmpSql = "SELECT 'C'"
        tmpSql = tmpSql & ",a.KUNNR"
        tmpSql = tmpSql & ",a.NAME1"
        tmpSql = tmpSql & ",''"
        tmpSql = tmpSql & ",1"
        tmpSql = tmpSql & ",1"

        tmpSql = tmpSql & " FROM  " & fn_TBName("KNA1 a")
        tmpSql = tmpSql & " ," & fn_TBName("KNB1 b")
        tmpSql = tmpSql & " where a.MANDT=b.MANDT"
        tmpSql = tmpSql & " and  a.KUNNR=b.KUNNR"
        tmpSql = tmpSql & " and b.MANDT = '" & m_MANDT & "'"
        tmpSql = tmpSql & " and b.BUKRS = '" & m_BUKRS & "'"

        tmpSql = tmpSql & " union all"
        tmpSql = tmpSql & " SELECT 'S'"
        tmpSql = tmpSql & ",a.LIFNR"
        tmpSql = tmpSql & ",a.NAME1"
        tmpSql = tmpSql & ",''"
        tmpSql = tmpSql & ",1"
        tmpSql = tmpSql & ",1"
        tmpSql = tmpSql & " FROM  " & fn_TBName("LFA1 a ")
        tmpSql = tmpSql & " ," & fn_TBName("LFB1 b")
        tmpSql = tmpSql & " where  a.MANDT=b.MANDT"
        tmpSql = tmpSql & " and  a.LIFNR=b.LIFNR"
        tmpSql = tmpSql & " and b.MANDT = '" & m_MANDT & "'"
        tmpSql = tmpSql & " and b.BUKRS = '" & m_BUKRS & "'"


        tmpSql = tmpSql & " ORDER BY 1,2"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True

    End Function
    Private Function OnTranAccount() As Boolean
        Dim tmpSql As String = ""


        OnTranAccount = False


        ' The account code is the rightmost m_SAKLN characters of SAKNR; with m_SAKLN 10, Oracle
        ' gets substr(b.SAKNR, length(b.SAKNR) - 9, 10).
        tmpSql = "select " & fn_Right("b.SAKNR", m_SAKLN)

        ' The name is TXT50 in language m_SPRAS, falling back to the cut code when that is null;
        ' max() is needed because the query groups by SAKNR.
        tmpSql = tmpSql & "," & DBExpand.xSQL_IsNull(m_DataBaseType, "max(case when t.SPRAS ='" & m_SPRAS & "' then t.TXT50  else null end)", fn_Right("b.SAKNR", m_SAKLN))
        ' Type code is 1 when XBILK is 'X', otherwise 5 when GVTYP is 'X', otherwise 6. The next
        ' column gives 1 for XBILK 'X' and -1 for anything else.
        tmpSql = tmpSql & " ,case"
        tmpSql = tmpSql & " when a.XBILK='X' then 1"
        tmpSql = tmpSql & " when a.GVTYP='X' then 5"
        tmpSql = tmpSql & " else 6"
        tmpSql = tmpSql & " end"
        tmpSql = tmpSql & ",case when a.XBILK ='X' then 1 else -1 end"
        ' MITKZ 'K' or 'D' sets the flag to 1 and maps 'K' to 'S' and 'D' to 'C', the same codes
        ' OnTranProject and OnTranProjectType use; any other MITKZ gives 0 and null.
        tmpSql = tmpSql & " ,case when b.MITKZ='K' then 1 when b.MITKZ='D' then 1 else 0 end "
        tmpSql = tmpSql & " ,case when b.MITKZ='K' then 'S' when b.MITKZ='D' then 'C' end "


        ' One blank column per project slot, matching the iMaxProjectCount passed to
        ' xExport_ToFile.
        For i = 1 To iMaxProjectCount
            tmpSql = tmpSql & ",''"
        Next
        tmpSql = tmpSql & " from " & fn_TBName("SKB1 b")
        tmpSql = tmpSql & " , " & fn_TBName("SKA1 a")
        tmpSql = tmpSql & " , " & fn_TBName("SKAT t")
        tmpSql = tmpSql & " where b.MANDT='" & m_MANDT & "'"
        tmpSql = tmpSql & " and a.MANDT='" & m_MANDT & "'"
        tmpSql = tmpSql & " and t.MANDT='" & m_MANDT & "'"
        tmpSql = tmpSql & " and b.BUKRS='" & m_BUKRS & "'"
        tmpSql = tmpSql & " and a.KTOPL='" & m_KTOPL & "'"
        ' SKAT is joined on SPRAS = m_SPRAS, so an account with no text row in that language is
        ' left out of the file.
        tmpSql = tmpSql & " and t.SPRAS='" & m_SPRAS & "'"
        tmpSql = tmpSql & " and b.SAKNR=a.SAKNR"
        tmpSql = tmpSql & " and a.SAKNR=t.SAKNR"
        tmpSql = tmpSql & " and a.KTOPL=t.KTOPL"

        tmpSql = tmpSql & " group by b.SAKNR,a.XBILK,a.GVTYP,b.MITKZ"
        tmpSql = tmpSql & " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, tmpSql, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim tmpSql As String = ""
        OnTranGLBal = False
        Dim iBegPeriod As Integer

        ' When OnIsZZGLBal holds, one query per period writes a row for each account with its
        ' opening balance and that period's debits and credits. Otherwise a single query writes
        ' only the opening balance at BegPeriod.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                tmpSql = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                tmpSql = tmpSql & " from("
                ' First inner half: the opening balance QCYE is HSLVT plus every period column
                ' before i; i = 3 gives sum(HSLVT) + sum(HSL01) + sum(HSL02).
                tmpSql = tmpSql & "select " & fn_Right("RACCT", m_SAKLN) & " KM"
                tmpSql = tmpSql & " ," & i & " QJ"
                tmpSql = tmpSql & " ,sum(HSLVT)"
                For iBegPeriod = 1 To i - 1
                    tmpSql = tmpSql & " + sum(HSL" & Format(iBegPeriod, "00") & ")"
                Next
                tmpSql = tmpSql & " QCYE"
                tmpSql = tmpSql & " ,0 QCSL"
                tmpSql = tmpSql & " ,0 JFFS"
                tmpSql = tmpSql & " ,0 DFFS"
                tmpSql = tmpSql & " ,0 JFSL"
                tmpSql = tmpSql & " ,0 DFSL"
                tmpSql = tmpSql & " From " & fn_TBName("FAGLFLEXT")
                tmpSql = tmpSql & " where RCLNT='" & m_MANDT & "'"
                tmpSql = tmpSql & " and RBUKRS='" & m_BUKRS & "'"
                tmpSql = tmpSql & " and RRCTY='0'"
                tmpSql = tmpSql & " and RYEAR='" & CurYear & "'"
                tmpSql = tmpSql & " group by RACCT,2"

                tmpSql = tmpSql & " Union all"
                tmpSql = tmpSql & " select " & fn_Right("RACCT", m_SAKLN) & " KM"
                tmpSql = tmpSql & " ," & i & " QJ"
                tmpSql = tmpSql & " ,0 QCYE"
                tmpSql = tmpSql & " ,0 QCSL"
                ' Second inner half: the period-i column goes to JFFS when DRCRK is 'S', and its
                ' absolute value goes to DFFS when it is 'H'. The outer group by a.KM, a.QJ adds
                ' both halves into one row per account and period.
                tmpSql = tmpSql & " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                tmpSql = tmpSql & " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"
                tmpSql = tmpSql & " ,0 JFSL"
                tmpSql = tmpSql & " ,0 DFSL"
                tmpSql = tmpSql & " From " & fn_TBName("FAGLFLEXT")
                tmpSql = tmpSql & " where RCLNT='" & m_MANDT & "'"
                tmpSql = tmpSql & " and RBUKRS='" & m_BUKRS & "'"
                tmpSql = tmpSql & " and RRCTY='0'"
                tmpSql = tmpSql & " and RYEAR='" & CurYear & "'"
                tmpSql = tmpSql & ") a"
                tmpSql = tmpSql & " group by a.KM,a.QJ"
                tmpSql = tmpSql & " Order By 1,2"
                ' The first period starts the file with append False and later periods append with
                ' True; periods 3 to 5 give one write followed by two appends.
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
                        Exit Function
                    End If
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, tmpSql, pAvi, True) = False Then
                        Exit Function
                    End If
                End If
            Next

            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        Else

            ' Opening balance at BegPeriod only: BegPeriod 1 leaves just sum(HSLVT), while
            ' BegPeriod 4 adds HSL01 through HSL03. The trailing ,0 fills the column after it.
            tmpSql = "select " & fn_Right("RACCT", m_SAKLN)
            For i = 1 To iMaxProjectCount
                tmpSql = tmpSql & " ,''"
            Next
            tmpSql = tmpSql & " ,sum(HSLVT)"
            For i = 1 To BegPeriod - 1
                tmpSql = tmpSql & " + sum(HSL" & Format(i, "00") & ")"
            Next i
            tmpSql = tmpSql & " ,0"
            tmpSql = tmpSql & " From " & fn_TBName("FAGLFLEXT")
            tmpSql = tmpSql & " where RCLNT='" & m_MANDT & "'"
            tmpSql = tmpSql & " and RBUKRS='" & m_BUKRS & "'"
            tmpSql = tmpSql & " and RRCTY='0'"
            tmpSql = tmpSql & " and RYEAR='" & CurYear & "'"
            tmpSql = tmpSql & " group by RACCT"
            tmpSql = tmpSql & " Order By 1"

            ' Adds one sort key per project slot after 'Order By 1'; with iMaxProjectCount 2 the
            ' clause ends as 'Order By 1,2,3'.
            For i = 1 To iMaxProjectCount
                tmpSql = tmpSql & "," & i + 1
            Next
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, tmpSql, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            End If

            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim tmpSql As String = ""

        OnTranGLVoucher = False

        ' Gathers lines from BSAS, BSIS, BSAD, BSID, BSAK and BSIK for this MANDT, BUKRS, year and
        ' period range, skipping BSTAT 'S'. DWLNR is blank for BSAS and BSIS, KUNNR for BSAD and
        ' BSID, and LIFNR for BSAK and BSIK. max(DWLNR) fills the first project column.
        tmpSql = "select '' "
        tmpSql = tmpSql & "," & fn_ToDate("BUDAT")
        tmpSql = tmpSql & ",MONAT"
        tmpSql = tmpSql & ",BLART"
        tmpSql = tmpSql & ",BELNR"
        tmpSql = tmpSql & ",0"
        tmpSql = tmpSql & "," & fn_Right("HKONT", m_SAKLN)
        tmpSql = tmpSql & ",max(DWLNR)"
        ' Starts at 2 because max(DWLNR) already fills project slot 1; with iMaxProjectCount 2,
        ' one blank column is added.
        For i = 2 To iMaxProjectCount
            tmpSql = tmpSql & ",''"
        Next
        tmpSql = tmpSql & ",SGTXT"
        ' DMBTR lands in the debit column when SHKZG is 'S' and in the credit column when it is
        ' 'H'.
        tmpSql = tmpSql & ",case when SHKZG = 'S' then DMBTR else 0 end"
        tmpSql = tmpSql & ",case when SHKZG = 'H' then DMBTR else 0 end"
        tmpSql = tmpSql & ",0"
        tmpSql = tmpSql & ",0"
        tmpSql = tmpSql & ",''"
        tmpSql = tmpSql & ",BUZEI"
        tmpSql = tmpSql & " from ("
        tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,HKONT,'' DWLNR,SGTXT,SHKZG,DMBTR,BUZEI" 'BSAS
        tmpSql = tmpSql & " from " & fn_TBName("BSAS")
        tmpSql = tmpSql & " where MANDT='" & m_MANDT & "' "
        tmpSql = tmpSql & " and BUKRS ='" & m_BUKRS & "' "
        tmpSql = tmpSql & " and GJAHR = '" & CurYear & "' "
        tmpSql = tmpSql & " and BSTAT <> 'S'"
        ' Periods are compared as two-digit text, so BegPeriod 3 and EndPeriod 12 give MONAT
        ' between '03' and '12'; unpadded, '3' would sort after '12'.
        tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

        tmpSql = tmpSql & vbCrLf & " Union All"
        tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,HKONT,'' DWLNR,SGTXT,SHKZG,DMBTR,BUZEI" 'BSIS
        tmpSql = tmpSql & " from " & fn_TBName("BSIS")
        tmpSql = tmpSql & " where MANDT='" & m_MANDT & "' "
        tmpSql = tmpSql & " and BUKRS ='" & m_BUKRS & "' "
        tmpSql = tmpSql & " and GJAHR = '" & CurYear & "' "
        tmpSql = tmpSql & " and BSTAT <> 'S'"
        tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"



        tmpSql = tmpSql & vbCrLf & " Union All"
        tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,HKONT,KUNNR DWLNR,SGTXT,SHKZG,DMBTR,BUZEI" 'BSAD
        tmpSql = tmpSql & " from " & fn_TBName("BSAD")
        tmpSql = tmpSql & " where MANDT='" & m_MANDT & "' "
        tmpSql = tmpSql & " and BUKRS ='" & m_BUKRS & "' "
        tmpSql = tmpSql & " and GJAHR = '" & CurYear & "' "
        tmpSql = tmpSql & " and BSTAT <> 'S'"
        tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

        tmpSql = tmpSql & vbCrLf & " Union All"
        tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,HKONT,KUNNR DWLNR,SGTXT,SHKZG,DMBTR,BUZEI" 'bsid
        tmpSql = tmpSql & " from " & fn_TBName("BSID")
        tmpSql = tmpSql & " where MANDT='" & m_MANDT & "' "
        tmpSql = tmpSql & " and BUKRS ='" & m_BUKRS & "' "
        tmpSql = tmpSql & " and GJAHR = '" & CurYear & "' "
        tmpSql = tmpSql & " and BSTAT <> 'S'"
        tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"


        tmpSql = tmpSql & vbCrLf & " Union All"
        tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,HKONT,LIFNR  DWLNR,SGTXT,SHKZG,DMBTR,BUZEI" 'BSAK
        tmpSql = tmpSql & " from " & fn_TBName("BSAK")
        tmpSql = tmpSql & " where MANDT='" & m_MANDT & "' "
        tmpSql = tmpSql & " and BUKRS ='" & m_BUKRS & "' "
        tmpSql = tmpSql & " and GJAHR = '" & CurYear & "' "
        tmpSql = tmpSql & " and BSTAT <> 'S'"
        tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

        tmpSql = tmpSql & vbCrLf & " Union All"
        tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,HKONT,LIFNR  DWLNR,SGTXT,SHKZG,DMBTR,BUZEI" 'BSIK
        tmpSql = tmpSql & " from " & fn_TBName("BSIK")
        tmpSql = tmpSql & " where MANDT='" & m_MANDT & "' "
        tmpSql = tmpSql & " and BUKRS ='" & m_BUKRS & "' "
        tmpSql = tmpSql & " and GJAHR = '" & CurYear & "' "
        tmpSql = tmpSql & " and BSTAT <> 'S'"
        tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

        tmpSql = tmpSql & ") v"
        ' OnMyTranProc calls this method when mTypePos is 0, so the group by is added on that path
        ' and merges lines that repeat in every grouped column.
        If mTypePos = 0 Then tmpSql = tmpSql & " group by BUDAT,MONAT,BLART,BELNR,BUZEI,HKONT,SGTXT,SHKZG,DMBTR"
        ' Sorted by MONAT, BLART, BELNR and then BUZEI, so the lines of one document come out
        ' together.
        tmpSql = tmpSql & vbCrLf & " order by 3,4,5,v.BUZEI"
        ' Turns any || concatenation into + for SQL Server.
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            tmpSql = Replace(tmpSql, "||", "+")
        End If


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, tmpSql, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Writes Voucher.txt itself rather than through xExport_ToFile, and splits the read into
    ''' segments listed in p8sap.ini. Section 分段 key 段数 gives the count, and keys 段1, 段2 and so on
    ''' give BELNR prefixes, each queried with LIKE 'prefix%'. The file is opened for appending and
    ''' closed in Finally, then passed to clsComm.DoExchange, and the line count is logged.
    ''' </summary>
    Private Function OnTranGLVoucher1() As Boolean
        Dim tmpSql As String = ""
        Dim MyData As DataTable
        Dim i, yCount, yiCount, ySetp, iVoucherNum, iRow As Long
        OnTranGLVoucher1 = False
        Dim vSql As String

        Dim sFileName As String

        Dim SaveFile As System.IO.StreamWriter
        Dim sBlank As String = ""

        Dim ExportDataList As New ArrayList

        OnTranGLVoucher1 = False

        pAvi.xSetTipText("正在搜索会计凭证...")
        pAvi.xSetProgressValue(0)
        ' A missing or non-numeric count formats to 0; with 0 the segment loop does not run, so no
        ' lines are written.
        ySetp = clsComm.xFormat(DBExpand.xReadProFile(clsFile.SupportPath() + "\p8sap.ini", "分段", "段数"), clsComm.iDataFormat.iInteger, , 0)
        If ySetp <> 0 Then
            For i = 1 To ySetp
                ExportDataList.Add(clsComm.xFormat(DBExpand.xReadProFile(clsFile.SupportPath() + "\p8sap.ini", "分段", "段" & i), clsComm.iDataFormat.iString, , 0))
            Next
        End If
        sFileName = sExportPath & "\Voucher.txt"
        yCount = 0
        yiCount = 0
        SaveFile = New IO.StreamWriter(sFileName, True, System.Text.Encoding.Default)
        Try

        pAvi.xSetProgressStep(ySetp)
        pAvi.xSetTipText("正在导出会计凭证...")
        For i = 0 To ySetp - 1
            tmpSql = "select '' "
            tmpSql = tmpSql & "," & fn_ToDate("BUDAT")
            tmpSql = tmpSql & ",MONAT"
            tmpSql = tmpSql & ",BLART"
            tmpSql = tmpSql & ",BELNR"
            tmpSql = tmpSql & ",0"
            tmpSql = tmpSql & "," & fn_Right("hkont", m_SAKLN)
            tmpSql = tmpSql & ",max(DWLNR)"
            tmpSql = tmpSql & ",sgtxt"
            tmpSql = tmpSql & ",case when shkzg = 'S' then dmbtr else 0 end"
            tmpSql = tmpSql & ",case when shkzg = 'H' then dmbtr else 0 end"
            tmpSql = tmpSql & ",0"
            tmpSql = tmpSql & ",0"
            tmpSql = tmpSql & ",''"
            tmpSql = tmpSql & ",buzei"
            tmpSql = tmpSql & " from ("
            tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,'' DWLNR,sgtxt,shkzg,dmbtr,buzei,1 ord" 'BSAS
            tmpSql = tmpSql & " from " & fn_TBName("BSAS")
            tmpSql = tmpSql & " where mandt='" & m_MANDT & "' "
            tmpSql = tmpSql & " and bukrs ='" & m_BUKRS & "' "
            If ySetp <> 0 Then
                tmpSql = tmpSql & " and BELNR like '" & ExportDataList.Item(i) & "%'"
            End If
            tmpSql = tmpSql & " and gjahr = '" & CurYear & "' "
            tmpSql = tmpSql & " and bstat <> 'S'"
            tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            tmpSql = tmpSql & vbCrLf & " Union All"
            tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,'' DWLNR,sgtxt,shkzg,dmbtr,buzei,4" 'BSIS
            tmpSql = tmpSql & " from " & fn_TBName("BSIS")
            tmpSql = tmpSql & " where mandt='" & m_MANDT & "' "
            tmpSql = tmpSql & " and bukrs ='" & m_BUKRS & "' "
            If ySetp <> 0 Then
                tmpSql = tmpSql & " and BELNR like '" & ExportDataList.Item(i) & "%'"
            End If
            tmpSql = tmpSql & " and gjahr = '" & CurYear & "' "
            tmpSql = tmpSql & " and bstat <> 'S'"
            tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            tmpSql = tmpSql & vbCrLf & " Union All"
            tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,KUNNR DWLNR,sgtxt,shkzg,dmbtr,buzei,2" 'bsad
            tmpSql = tmpSql & " from " & fn_TBName("BSAD")
            tmpSql = tmpSql & " where mandt='" & m_MANDT & "' "
            tmpSql = tmpSql & " and bukrs ='" & m_BUKRS & "' "
            If ySetp <> 0 Then
                tmpSql = tmpSql & " and BELNR like '" & ExportDataList.Item(i) & "%'"
            End If
            tmpSql = tmpSql & " and gjahr = '" & CurYear & "' "
            tmpSql = tmpSql & " and bstat <> 'S'"
            tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            tmpSql = tmpSql & vbCrLf & " Union All"
            tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,KUNNR DWLNR,sgtxt,shkzg,dmbtr,buzei,5" 'bsid
            tmpSql = tmpSql & " from " & fn_TBName("BSID")
            tmpSql = tmpSql & " where mandt='" & m_MANDT & "' "
            tmpSql = tmpSql & " and bukrs ='" & m_BUKRS & "' "
            If ySetp <> 0 Then
                tmpSql = tmpSql & " and BELNR like '" & ExportDataList.Item(i) & "%'"
            End If
            tmpSql = tmpSql & " and gjahr = '" & CurYear & "' "
            tmpSql = tmpSql & " and bstat <> 'S'"
            tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            tmpSql = tmpSql & vbCrLf & " Union All"
            tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,LIFNR DWLNR,sgtxt,shkzg,dmbtr,buzei,3" 'bsak
            tmpSql = tmpSql & " from " & fn_TBName("BSAK")
            tmpSql = tmpSql & " where mandt='" & m_MANDT & "' "
            tmpSql = tmpSql & " and bukrs ='" & m_BUKRS & "' "
            If ySetp <> 0 Then
                tmpSql = tmpSql & " and BELNR like '" & ExportDataList.Item(i) & "%'"
            End If
            tmpSql = tmpSql & " and gjahr = '" & CurYear & "' "
            tmpSql = tmpSql & " and bstat <> 'S'"
            tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            tmpSql = tmpSql & vbCrLf & " Union All"
            tmpSql = tmpSql & vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,LIFNR DWLNR,sgtxt,shkzg,dmbtr,buzei,6" 'bsik
            tmpSql = tmpSql & " from " & fn_TBName("BSIK")
            tmpSql = tmpSql & " where mandt='" & m_MANDT & "' "
            tmpSql = tmpSql & " and bukrs ='" & m_BUKRS & "' "
            If ySetp <> 0 Then
                tmpSql = tmpSql & " and BELNR like '" & ExportDataList.Item(i) & "%'"
            End If
            tmpSql = tmpSql & " and gjahr = '" & CurYear & "' "
            tmpSql = tmpSql & " and bstat <> 'S'"
            tmpSql = tmpSql & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            tmpSql = tmpSql & ") v"
            tmpSql = tmpSql & vbCrLf & " group by BUDAT,MONAT,BLART,BELNR,buzei,hkont,sgtxt,shkzg,dmbtr"
            ' Columns 5, 14 and 15 are BELNR, the blank text column and BUZEI, so each document's
            ' lines are read in item order.
            tmpSql = tmpSql & vbCrLf & " order by 5,14,15"
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                tmpSql = Replace(tmpSql, "||", "+")
            End If
            pAvi.xSetTipText("正在导出会计凭证 " & ExportDataList.Item(i) & " (" & yiCount & ") ...")
            mFormInfo.MyP8Client.CommandText = tmpSql
            MyData = mFormInfo.MyP8Client.GetDataTable

            Dim vchdate, vchtxt, jzlx, vchhead As String
            Dim vchnum As Long
            jzlx = ""
            vchhead = ""
            Dim vchsjnum As String
            vchsjnum = ""
            ' Item indexes are 1 date, 2 MONAT, 3 BLART, 4 BELNR and 14 BUZEI. A new voucher
            ' number starts in yCount whenever MONAT, BLART or BELNR differs from the previous
            ' row.
            For iRow = 0 To MyData.Rows.Count - 1
                vchnum = clsComm.xFormat(MyData.Rows(iRow).Item(2), clsComm.iDataFormat.iInteger, , 0)
                vchtxt = clsComm.xFormat(MyData.Rows(iRow).Item(3), clsComm.iDataFormat.iString, , 0)
                If vchtxt = "" Then
                    ' A blank BLART becomes 记帐, so vchtxt is never empty. Since jzlx is reset to
                    ' "" for each segment, the first row of every segment always opens a new
                    ' voucher.
                    vchtxt = "记帐"
                End If
                vchdate = IIf(IsDBNull(MyData.Rows(iRow).Item(4)), "", clsComm.xFormat(MyData.Rows(iRow).Item(4), clsComm.iDataFormat.iString, , 255))
                If iVoucherNum <> vchnum Or jzlx <> vchtxt Or vchhead <> vchdate Then
                    yCount = yCount + 1
                    iVoucherNum = vchnum
                    jzlx = vchtxt
                    vchhead = vchdate
                    vchsjnum = clsComm.xFormat(MyData.Rows(iRow).Item(14), clsComm.iDataFormat.iString, "", 255)
                Else
                    ' Within one voucher, a row whose BUZEI equals the previous row's is skipped;
                    ' BUZEI 001, 001, 002 write two lines.
                    If clsComm.xFormat(MyData.Rows(iRow).Item(14), clsComm.iDataFormat.iString, "", 255) = vchsjnum Then
                        '如果排序号相同,则跳过该行
                        GoTo L3
                    End If
                    vchsjnum = clsComm.xFormat(MyData.Rows(iRow).Item(14), clsComm.iDataFormat.iString, "", 255)
                End If
                ' yCount keeps counting across segments, so voucher numbers stay unique through
                ' the whole file.
                vSql = yCount
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(1), clsComm.iDataFormat.iDate) 'voucher.cdate  
                vSql = vSql & vbTab & vchnum
                vSql = vSql & vbTab & Strings.Left(vchtxt, 255) 'voucher.ctype 
                vSql = vSql & vbTab & vchdate
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(5), clsComm.iDataFormat.iInteger, 0)
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(6), clsComm.iDataFormat.iString, , 255) 'docu.ckemu  科目编码
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(7), clsComm.iDataFormat.iString, , 255) 'docu.ckems  科目名称
                ' Space(5) with its spaces turned into tabs adds five empty fields.
                vSql = vSql & Replace(Space(5), " ", vbTab)
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(8), clsComm.iDataFormat.iString, , 255) '  摘要
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(9), clsComm.iDataFormat.iDouble, 0, 2)
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(10), clsComm.iDataFormat.iDouble, 0, 2)
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(11), clsComm.iDataFormat.iDouble, 0, 4) 'F21-原币借方金额
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(12), clsComm.iDataFormat.iDouble, 0, 4) 'F22-原币贷方金额
                vSql = vSql & vbTab & clsComm.xFormat(MyData.Rows(iRow).Item(13), clsComm.iDataFormat.iString, , 255) 'f52=图片保存地址
                SaveFile.WriteLine(vSql)
                yiCount = yiCount + 1
                ' The tip text is refreshed every 1000 lines written.
                If yiCount Mod 1000 = 0 Then pAvi.xSetTipText("正在导出会计凭证 " & ExportDataList.Item(i) & " (" & yiCount & ") ...")
                pAvi.xSetProgressValue(MyData.Rows.Count, iRow)
                ' A cancel leaves the row loop; the check after the loop logs the stop and leaves
                ' the segment loop.
                If pAvi.xStoped Then Exit For
L3:
            Next

            pAvi.xSetTipText("正在导出会计凭证 " & ExportDataList.Item(i) & " (" & yiCount & ") ...")
            pAvi.xAddStep()
            If pAvi.xStoped() Then
                clsFile.xWriteLogs(sExportPath, "导出会计凭证出错: 用户中断导出!")
                Exit For
            End If

        Next

        Finally
        ' Runs even when a query throws, so the writer is always flushed and closed.
        SaveFile.Flush()
        SaveFile.Close()
        End Try
        SaveFile = Nothing
        Call clsComm.DoExchange(sFileName)
        clsFile.xWriteLogs(sExportPath, "导出会计凭证记录数: " & CStr(yiCount))
        OnTranGLVoucher1 = True
    End Function

    Private Function OnTranICCate() As Boolean
        Dim tmpSql As String = ""
        OnTranICCate = False

        ' Lists each T134 MTART with its T134T text in language m_SPRAS for this MANDT, padded
        ' with '' and 1, 1.
        tmpSql = "select t.MTART,tt.MTBEZ,'',1,1 from " & fn_TBName("T134", "t") & " ," & fn_TBName("T134T", "tt") & " where t.MTART = tt.MTART and t.MANDT=tt.MANDT and t.MANDT='" & m_MANDT & "'and tt.SPRAS='" & m_SPRAS & "' order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then 'ICCATE2.PRG
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICCate = True
    End Function

    Private Function OnTranICType() As Boolean
        Dim tmpSql As String = ""
        OnTranICType = False

        tmpSql = " "
        ' No query runs; xExportZeroFile receives the ICType file type and the progress window.
        If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, pAvi) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICType = True
    End Function

    Private Function OnTranICItem() As Boolean
        Dim tmpSql As String = ""
        OnTranICItem = False
        ' SQL Server uses LEFT JOINs. The other types list the tables and mark the T006A join as
        ' outer, with (+) for Oracle and ODBC and *= otherwise. Both forms filter on m_SPRAS and
        ' MANDT and output MATNR, MAKTX, MTART, two blanks, MSEHL, three zeros and 3.
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            tmpSql = "SELECT M.MATNR,T.MAKTX,M.MTART,'','',TT.MSEHL,0,0,0,3 "
            tmpSql = tmpSql & " FROM " & fn_TBName("MARA", "M")
            tmpSql = tmpSql & " LEFT JOIN " & fn_TBName("MAKT", "T")
            tmpSql = tmpSql & " ON M.MATNR = T.MATNR AND M.MANDT=T.MANDT"
            tmpSql = tmpSql & " LEFT JOIN " & fn_TBName("T006A", "TT")
            tmpSql = tmpSql & " ON M.MANDT=TT.MANDT AND M.MEINS = TT.MSEHI AND T.SPRAS=TT.SPRAS"
            tmpSql = tmpSql & " WHERE  T.SPRAS='" & m_SPRAS & "' "
            tmpSql = tmpSql & " AND M.MANDT='" & m_MANDT & "'  ORDER BY 1"

        Else
            tmpSql = "select m.matnr,t.maktx,m.mtart,'','',tt.msehl,0,0,0,3 "
            tmpSql = tmpSql & " from " & fn_TBName("mara", "m") & " ," & fn_TBName("makt", "t") & " ," & fn_TBName("t006A", "tt")
            tmpSql = tmpSql & " where m.matnr = t.matnr "
            If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then

                tmpSql = tmpSql & " and  m.meins = tt.msehi(+) "
            Else
                tmpSql = tmpSql & " and  m.meins *= tt.msehi "
            End If

            tmpSql = tmpSql & " and t.SPRAS='" & m_SPRAS & "' "
            tmpSql = tmpSql & " and t.SPRAS=tt.SPRAS and m.mandt=t.mandt and m.mandt=tt.mandt "
            tmpSql = tmpSql & " and m.mandt='" & m_MANDT & "'  order by 1"
        End If

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICItem = True
    End Function

    Private Function OnTranICStock() As Boolean
        Dim tmpSql As String = ""
        OnTranICStock = False

        ' One row per LGORT of this MANDT; MAX(LGOBE) picks one name when T001L holds several for
        ' the same LGORT.
        tmpSql = "SELECT DISTINCT LGORT"
        tmpSql = tmpSql & ",MAX(LGOBE) FROM " & fn_TBName("T001L") & " WHERE MANDT='" & m_MANDT & "' GROUP BY LGORT ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICStock = True
    End Function

    Private Function OnTranICBussType() As Boolean
        Dim tmpSql As String = ""
        OnTranICBussType = False

        ' Builds a key from each distinct BWART and SHKZG pair in MSEG for CurYear. BWART '101'
        ' with SHKZG 'S' gives '101S', BTEXT plus '-0' and flag 0, and any SHKZG other than 'S'
        ' gives '-1' and 1. OnTranICList outputs the same BWART plus SHKZG key.
        tmpSql = " select ywlx"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then

            tmpSql = tmpSql & ",t156ht.btext || decode(shkzg,'S','-0','-1'),decode(shkzg,'S',0,1) from"
            tmpSql = tmpSql & " (select distinct mseg.bwart || mseg.shkzg as ywlx"
        Else
            tmpSql = tmpSql & ",t156ht.btext + case when shkzg='S' then '-0' else '-1' end ,case when shkzg='S' then 0 else 1 end from"
            tmpSql = tmpSql & " (select distinct mseg.bwart + mseg.shkzg as ywlx"
        End If
        tmpSql = tmpSql & ",mseg.bwart,mseg.mandt,mseg.shkzg"
        tmpSql = tmpSql & " from " & fn_TBName("mseg") & " where mandt='" & m_MANDT & "' and mjahr='" & CurYear & "') mg"
        tmpSql = tmpSql & " ," & fn_TBName("t156ht")
        tmpSql = tmpSql & " Where mg.bwart = t156ht.bwart And mg.mandt = t156ht.mandt"
        tmpSql = tmpSql & " and mg.mandt='" & m_MANDT & "' and t156ht.SPRAS='" & m_SPRAS & "'"
        tmpSql = tmpSql & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICBussType = True
    End Function

    Private Function OnTranICBal() As Boolean
        Dim tmpSql As String = ""
        OnTranICBal = False

        ' No query runs; xExportZeroFile receives the ICBal file type and the progress window.
        If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, pAvi) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICBal = True
    End Function

    Private Function OnTranICList() As Boolean
        Dim tmpSql As String = ""
        OnTranICList = False


        ' One row per MSEG line joined to its MKPF header for this BUKRS, MANDT and MJAHR. Months
        ' come from characters 5-6 of BLDAT and are compared as two-digit text.
        tmpSql = "select ''"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then

            tmpSql = tmpSql & ",m.bwart || shkzg,p.mblnr,to_date(p.bldat,'YYYY-MM-DD')"
        Else
            tmpSql = tmpSql & ",m.bwart + shkzg,p.mblnr,substring(p.bldat,1,4) + '-'+ substring(p.bldat,5,2) + '-' + substring(p.bldat,7,2)"
        End If
        tmpSql = tmpSql & ",m.umlgo,m.lgort,"
        ' The partner name comes from KNA1 when KUNNR is not blank, and otherwise from LFA1 by
        ' LIFNR.
        tmpSql = tmpSql & " case when m.kunnr<>' ' then (select name1 from " & fn_TBName("kna1") & "  where m.kunnr = kna1.kunnr and m.mandt=kna1.mandt and kna1.SPRAS='" & m_SPRAS & "') "
        tmpSql = tmpSql & " else (select name1 from " & fn_TBName("lfa1") & "  where lfa1.lifnr = m.lifnr and m.mandt=lfa1.mandt and lfa1.SPRAS='" & m_SPRAS & "') end ,"
        ' Unit price is DMBTR / ERFMG, or 0 when ERFMG is 0, so a zero quantity never divides.
        tmpSql = tmpSql & " m.matnr,case when m.erfmg<>0 then m.dmbtr/m.erfmg else 0 end ,"
        tmpSql = tmpSql & " m.erfmg , m.dmbtr, 0, 0, m.sgtxt, p.usnam, m.ZEILE"
        tmpSql = tmpSql & " from " & fn_TBName("mkpf", "p") & " ," & fn_TBName("mseg", "m")
        tmpSql = tmpSql & " where p.mandt=m.mandt and p.mblnr=m.mblnr and m.MJAHR=p.MJAHR and m.BUKRS='" & m_BUKRS & "' and p.mandt='" & m_MANDT & "' and m.MJAHR='" & CurYear & "'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then

            tmpSql = tmpSql & " and substr(p.bldat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        Else
            tmpSql = tmpSql & " and substring(p.bldat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        End If
        ' Sorted by MBLNR (column 3) and ZEILE (column 16).
        tmpSql = tmpSql & " order by 3,16"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranICList = True
    End Function

    Private Function OnTranIC_Buy() As Boolean
        Dim tmpSql As String = ""
        OnTranIC_Buy = False


        ' Reads EKKO headers with BSTYP 'F' and their EKPO lines for this BUKRS and MANDT; year
        ' and month come from characters 1-4 and 5-6 of BEDAT. Name, currency text and unit text
        ' come from correlated sub-selects in language m_SPRAS.
        tmpSql = " select ''"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            tmpSql = tmpSql & ",to_date(ko.bedat,'YYYY-MM-DD')"
        Else
            tmpSql = tmpSql & ",substring(ko.bedat,1,4) + '-'+ substring(ko.bedat,5,2) + '-' + substring(ko.bedat,7,2)"
        End If
        tmpSql = tmpSql & ",ko.bsart,ko.ebeln,'',"
        tmpSql = tmpSql & " (select name1 from " & fn_TBName("lfa1") & " where lfa1.lifnr = ko.lifnr and ko.mandt=lfa1.mandt and lfa1.SPRAS='" & m_SPRAS & "'),"
        tmpSql = tmpSql & "(select ktext from " & fn_TBName("tcurt") & " where ko.waers = tcurt.waers and tcurt.SPRAS='" & m_SPRAS & "' and  ko.mandt=tcurt.mandt)"
        tmpSql = tmpSql & ",ko.wkurs,po.matnr,po.menge,"
        tmpSql = tmpSql & "(select msehl from " & fn_TBName("t006A") & " where po.meins = t006A.msehi and ko.mandt=t006A.mandt and t006A.SPRAS='" & m_SPRAS & "'),po.netpr,po.brtwr,0,0,0,'','',ko.ernam"
        tmpSql = tmpSql & " from " & fn_TBName("ekko", "ko") & "," & fn_TBName("ekpo", "po")
        tmpSql = tmpSql & " where ko.ebeln = po.ebeln and ko.bukrs = po.bukrs and ko.mandt = po.mandt"
        tmpSql = tmpSql & " and po.bukrs='" & m_BUKRS & "'and ko.mandt='" & m_MANDT & "' and ko.bstyp='F'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            tmpSql = tmpSql & " and substr(ko.bedat,1,4)='" & CurYear & "'"
            tmpSql = tmpSql & " and substr(ko.bedat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        Else
            tmpSql = tmpSql & " and substring(ko.bedat,1,4)='" & CurYear & "'"
            tmpSql = tmpSql & " and substring(ko.bedat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        End If
        tmpSql = tmpSql & " order by ko.ebeln"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranIC_Buy = True
    End Function

    Private Function OnTranIC_Sale() As Boolean
        Dim tmpSql As String = ""
        OnTranIC_Sale = False


        ' Reads VBAK rows with VBTYP 'C' and their VBAP lines; the join to TVKO on VKORG is what
        ' limits them to this BUKRS. Date, year and month come from AUDAT as in OnTranIC_Buy, and
        ' the lines are sorted by VBELN and then POSNR.
        tmpSql = " select ''"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            tmpSql = tmpSql & ",to_date(k.audat,'YYYY-MM-DD')"
        Else
            tmpSql = tmpSql & ",substring(k.audat,1,4) + '-'+ substring(k.audat,5,2) + '-' + substring(k.audat,7,2)"
        End If
        tmpSql = tmpSql & ",k.auart,k.vbeln,'',"
        tmpSql = tmpSql & " (select name1 from " & fn_TBName("kna1") & " where kna1.kunnr = k.kunnr and k.mandt=kna1.mandt and kna1.SPRAS='" & m_SPRAS & "'),"
        tmpSql = tmpSql & " (select ktext from " & fn_TBName("tcurt") & " where o.waers = tcurt.waers and tcurt.SPRAS='" & m_SPRAS & "' and o.mandt=tcurt.mandt)"
        tmpSql = tmpSql & "  ,0,p.matnr,p.kwmeng,"
        tmpSql = tmpSql & " (select msehl from " & fn_TBName("t006A") & " where p.vrkme = t006A.msehi and p.mandt=t006A.mandt and t006A.SPRAS='" & m_SPRAS & "'),p.netpr,p.netwr,0,0,0,p.arktx,'',k.ernam"
        tmpSql = tmpSql & " from " & fn_TBName("vbak", "k") & " ," & fn_TBName("vbap", "p") & " ," & fn_TBName("tvko", "o")
        tmpSql = tmpSql & " where k.vbeln = p.vbeln and k.mandt = p.mandt "
        tmpSql = tmpSql & " and o.vkorg=k.vkorg and o.mandt = k.mandt and o.bukrs='" & m_BUKRS & "' and k.mandt='" & m_MANDT & "'and k.vbtyp='C'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            tmpSql = tmpSql & " and substr(k.audat,1,4)='" & CurYear & "'"
            tmpSql = tmpSql & " and substr(k.audat,5,2) between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        Else
            tmpSql = tmpSql & " and substring(k.audat,1,4)='" & CurYear & "'"
            tmpSql = tmpSql & " and substring(k.audat,5,2) between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        End If
        tmpSql = tmpSql & "  order by k.vbeln,p.posnr"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, tmpSql, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' Returns SQL that keeps the last iLen characters of a column. Oracle starts substr at length
    ''' - (iLen - 1), so a 12-character value with iLen 10 keeps characters 3 to 12. SQL Server,
    ''' ODBC and DB2 use right(). Any other type gets an empty string.
    ''' </summary>
    Private Function fn_Right(ByVal sFiledName As String, ByVal iLen As Integer) As String
        fn_Right = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            fn_Right = "substr(" & sFiledName & ", length(" & sFiledName & ") - " & (iLen - 1) & ", " & iLen & ")"
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Or m_DataBaseType = eDataBaseType.eDB_DB2 Then
            fn_Right = "right(" & sFiledName & " , " & iLen & ")"
        End If
    End Function

    ''' <summary>
    ''' Returns SQL that turns eight-character text into YYYY-MM-DD by taking characters 1-4, 5-6
    ''' and 7-8 and joining them with hyphens.
    ''' </summary>
    Private Function fn_ToDate(ByVal sFiledName As String) As Object
        fn_ToDate = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            ' Turns YYYYMMDD text into YYYY-MM-DD. An ODBC data source uses the same || form as Oracle.
            fn_ToDate = "substr(" & sFiledName & ", 1,4) || '-' || substr(" & sFiledName & ", 5,2) || '-' || substr(" & sFiledName & ", 7,2)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Or m_DataBaseType = eDataBaseType.eDB_DB2 Then
            ' SQL Server and DB2 get left and substring joined with +.
            fn_ToDate = "left(" & sFiledName & ",4) + '-' + substring(" & sFiledName & ", 5,2) + '-' + substring(" & sFiledName & ",7,2)"
        End If
    End Function

    ''' <summary>
    ''' Resets the Oracle link type that OnLoadTree may have switched to odp, so the shared DBExpand
    ''' setting does not outlive this form.
    ''' </summary>
    Private Sub frmSAPR3_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        CommLib.DBExpand.xSetOracleLinkType(CommLib.DBExpand.eOracleLinkType.NONE)
    End Sub
End Class
