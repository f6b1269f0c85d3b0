' Builds a tree of databases, their T000 clients, T001 companies and T004 charts, then exports the
' financial and inventory data of each checked chart leaf to text files. OnLoadTree fills the tree
' through OnLoadDB, OnLoadCorp, OnLoadComp and OnLoadAcct. Selecting a leaf (OnLoadTreeItem) or
' exporting one (iniTranPar) copies the node path into shared fields such as m_MANDT, m_BUKRS,
' m_KTOPL, mDBName, m_Owner and m_SAKLN, which every query builder reads through fn_TBName,
' fn_Right and fn_ToDate. OnTranProc runs WorkProc on a background worker that visits each checked
' leaf in turn, and OnMyTranProc runs the enabled export steps in a fixed order, advancing TranPgr
' one step after each. m_DataBaseType switches the SQL text between Oracle/ODBC syntax and SQL
' Server/Sybase syntax.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports SysProg
Imports p8Form
Imports System.Windows.Forms
Imports System.IO

Public Class frmSAPR3
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Describes the form to the base class (accepted database types, collection type, export info)
    ''' and carries the shared MyP8Client through which every query in this class runs, so changing
    ''' its ConnectionString redirects all later queries.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date '开始日期(点查询时初始化日期)
    Private m_sConn As String = ""  '数据连接字符串
    ''' <summary>
    ''' Prefix that fn_TBName puts before every table name: the database name itself for Oracle and
    ''' ODBC, otherwise the owner of the T000 table as read from sysusers; OnLoadCorp and iniTranPar
    ''' set it per database.
    ''' </summary>
    Private m_Owner As String = ""
    ''' <summary>
    ''' Database being worked on; OnLoadTree sets it from each database row, and OnLoadTreeItem and
    ''' iniTranPar take it from the text of a leaf's great-grandparent node.
    ''' </summary>
    Private mDBName As String = ""
    Private m_MANDT As String  '客户
    Private m_BUKRS As String   '公司
    Private m_KTOPL As String   '科目表
    Private m_SPRAS As String  '语种
    ''' <summary>
    ''' Width used by fn_Right to cut account numbers; it is taken from the chart row's SAKLN and
    ''' raised to 10 when smaller, so a SAKLN of 8 or a blank value gives 10 while 12 stays 12.
    ''' </summary>
    Private m_SAKLN As Long  '科目长度
    ''' <summary>
    ''' Selected index of CmbType; 0 makes OnMyTranProc export vouchers through OnTranGLVoucher, any
    ''' other index through the segmented OnTranGLVoucher1.
    ''' </summary>
    Private mTypePos As Integer
    Private sCorp As String = ""  '公司字符串
    Private m_PK_Corp As String = ""  '公司编码
    Private m_PK_Glorg As String = ""  '账簿编码
    Private m_PK_Acct As String = "" '科目编码
    ''' <summary>
    ''' Chart row of the current leaf, whose Item(1) is the SAKLN length that OnLoadYear and
    ''' iniTranPar turn into m_SAKLN.
    ''' </summary>
    Private vAcct As DataRow    '科目数据行
    ''' <summary>
    ''' Progress display and background worker of the running export; it is also stored in
    ''' mFormInfo, and every export step checks its Stoped flag and calls AddStep on it.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Private m_dbArr() As ArrayList = Nothing '临时存储需要传数据的库
    ''' <summary>
    ''' Year and period range copied from the base form at the start of OnMyTranProc; the queries
    ''' filter on them, with periods written as two-digit strings.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer, m_DataBaseType As eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of project columns in the account, balance and voucher files; those queries add blank
    ''' columns for them and pass the same count to xExport_ToFile.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' The field i is the loop counter of OnTranAccount, OnTranGLBal and OnTranGLVoucher, shared at
    ''' class level rather than local to each method.
    ''' </summary>
    Dim i As Integer, s As String, sBegPeriod As String
    Private TmpData As DataTable
    Dim sql As String = ""
    Private iAcctCount As Integer = 0


    ''' <summary>
    ''' Declares Oracle, SQL Server, ODBC DSN and Sybase as the accepted database types with Oracle
    ''' preselected, database collection as the collection type and financial data as the export
    ''' info, and resets the voucher mode to index 0 before handing mFormInfo to the base class.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle, eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_ODBC_Dns, eDataBaseType.eDB_Sybase}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        Me.CmbType.SelectedIndex = 0
        mTypePos = 0
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Has no body, so it returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
    End Function
    ''' <summary>
    ''' Offers no search results; the tree is built by OnLoadTree instead.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Rebuilds TVItems with four levels: database name, client shown as MANDT(MTEXT) with MANDT as
    ''' Tag, company with its T001 row as Tag, and chart leaf with its T004 row from the table named
    ''' AcctData as Tag. Each database is queried in turn through mFormInfo.MyP8Client; an empty
    ''' client, company or chart result ends the whole method, keeping the nodes added so far and
    ''' skipping the first-leaf selection.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L2
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim arrP As Windows.Forms.TreeNode, arrC As Windows.Forms.TreeNode, arrA As Windows.Forms.TreeNode, arrL As Windows.Forms.TreeNode
        Dim cDBname As DataTable
        Dim dtAcct As DataTable
        Dim dbArr As ArrayList '临时存储数据库
        Dim vData1 As DataTable

        Dim dt As DataTable
        Dim sUrl As String = ""
        Dim sPort As String = ""
        ' Reads the configured link for the current database type from the 数据链接 section into sUrl
        ' and sPort; only sUrl is used below.
        xReadSystemProFileWithComment(ConfigData, "数据链接", xGetDatabaseTypeName(m_DataBaseType), sUrl, sPort)
        ' When no URL is configured and the NLS_LANG character set after the dot is WE8DEC, the
        ' Oracle link type is switched to ODP. frmSAPR3_FormClosing sets it back to None. An unset
        ' variable splits into a single element and is skipped.
        If sUrl = "" Then
            Dim NLS_LANG() As String = Split(System.Environment.GetEnvironmentVariable("nls_lang"), ".")
            If NLS_LANG.Length > 1 Then
                If NLS_LANG(1).ToUpper = "WE8DEC" Then
                    xSetOracleLinkType(eOracleLinkType.ODP)
                End If
            End If
        End If
        ' A fresh client is created for the selected database type on every reload; OnLoadDB
        ' points it at the master database and OnLoadCorp later at each listed database.
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)
        dbArr = OnLoadDB()
        ' OnLoadDB returns a list whose first item is the table of database names; an empty list
        ' means none was found and a message has already been shown.
        If dbArr.Count > 0 Then
            vData1 = dbArr(0)
        Else
            Exit Sub
        End If
        If vData1.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim iCount0 As Integer, kk As Integer, ll As Integer, mm As Integer
        Dim strKey As String
        m_Owner = mDBName
        For iCount0 = 0 To vData1.Rows.Count - 1
            arrP = New Windows.Forms.TreeNode
            arrP.Text = CStr(vData1.Rows(iCount0).Item(0))
            arrP.Tag = vData1.Rows(iCount0).Item(0)
            Me.TVItems.Nodes.Add(arrP)
            ' mDBName has to be set before OnLoadCorp, which builds m_sConn and m_Owner from it;
            ' OnLoadComp and OnLoadAcct then reuse that connection and owner, so the three calls
            ' must stay in this order.
            mDBName = CStr(vData1.Rows(iCount0).Item(0))
            cDBname = OnLoadCorp()
            If IsNothing(cDBname) OrElse cDBname.Rows.Count = 0 Then
                Exit Sub
            End If
            dt = OnLoadComp()
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Exit Sub
            End If
            dtAcct = OnLoadAcct()
            If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
                Exit Sub
            End If
            ' Naming the table marks its rows as chart rows; OnLoadTreeItem and GetNode check this
            ' name to tell chart leaves from company nodes, whose Tag is also a DataRow.
            dtAcct.TableName = "AcctData"
            For kk = 0 To cDBname.Rows.Count - 1
                arrC = New Windows.Forms.TreeNode
                arrC.Text = CStr(cDBname.Rows(kk).Item(1))
                ' The Tag holds the plain MANDT value, which OnLoadTreeItem and iniTranPar read
                ' back as a String from a leaf's grandparent.
                arrC.Tag = cDBname.Rows(kk).Item(0)
                arrP.Nodes.Add(arrC)
                m_MANDT = cDBname.Rows(kk).Item(0)
                For ll = 0 To dt.Rows.Count - 1
                    ' Column 4 of the OnLoadComp result is MANDT, so each company is placed only
                    ' under its own client.
                    If dt.Rows(ll).Item(4) = m_MANDT Then
                        '按照账簿填报的账簿显示
                        arrA = New Windows.Forms.TreeNode
                        arrA.Text = CStr(dt.Rows(ll).Item(1))
                        ' The whole T001 row is kept; later code reads Item(0) as BUKRS and
                        ' Item(2) as KTOPL from a leaf's parent.
                        arrA.Tag = dt.Rows(ll)
                        arrC.Nodes.Add(arrA)
                        m_BUKRS = dt.Rows(ll).Item(0) '账簿编码
                        m_KTOPL = dt.Rows(ll).Item(2)  '科目表
                        For mm = 0 To dtAcct.Rows.Count - 1
                            ' A chart row is attached when its MANDT and KTOPL match this client
                            ' and company, so a row with KTOPL K1 and MANDT 100 goes under every
                            ' company of client 100 whose KTOPL is K1; the row with blank KTOPL
                            ' and MANDT, built by OnLoadAcct when T004 cannot be read, goes under
                            ' every company.
                            If (dtAcct.Rows(mm).Item(2) = m_MANDT AndAlso dtAcct.Rows(mm).Item(0) = m_KTOPL) OrElse (dtAcct.Rows(mm).Item(2) = "" AndAlso dtAcct.Rows(mm).Item(0) = "") Then
                                ' A blank chart row has no name of its own, so the leaf is
                                ' labelled with the company's KTOPL while its Tag keeps the
                                ' placeholder row with SAKLN 10.
                                If dtAcct.Rows(mm).Item(0) = "" Then
                                    strKey = m_KTOPL
                                    arrL = New Windows.Forms.TreeNode
                                    arrL.Text = strKey
                                    arrL.Tag = dtAcct.Rows(mm)
                                    arrA.Nodes.Add(arrL)
                                Else
                                    arrL = New Windows.Forms.TreeNode
                                    arrL.Text = CStr(dtAcct.Rows(mm).Item(0))
                                    arrL.Tag = dtAcct.Rows(mm)
                                    arrA.Nodes.Add(arrL)
                                End If

                            End If
                        Next
                    End If
                Next
            Next

        Next

        iCompanyLevel = 2

        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L1:
        Exit Sub
' Errors anywhere in the method show their text and leave through L1 without selecting a leaf.
L2:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        GoTo L1
    End Sub
    ''' <summary>
    ''' Reacts only to chart leaves: client, company and database are taken from the parent,
    ''' grandparent and great-grandparent nodes, m_sConn is rebuilt for that database, and the year
    ''' and period lists are reloaded. The connection string is only stored here; iniTranPar assigns
    ''' it to the client at export time.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        ' Database and client nodes carry plain column values rather than DataRows and fail the
        ' first test; company nodes carry T001 rows and fail the table-name test, so both are
        ' ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = CType(e.Tag, DataRow)
                m_KTOPL = CType(e.Parent.Tag, DataRow).Item(2)  '科目表
                m_BUKRS = CType(e.Parent.Tag, DataRow).Item(0)   '公司
                m_MANDT = CType(e.Parent.Parent.Tag, String)  '客户
                sCompanyName = e.Parent.Text
                mDBName = e.Parent.Parent.Parent.Text
                ' bolConWithServer chooses between connecting by the server name in cobServer and
                ' by IP, instance and port; both forms use the same user and password fields.
                If bolConWithServer = True Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        Else    '以公司为单位导出时,科目表为空
            Exit Sub
        End If
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Connects to the master database and asks xSQL_FindDB for the databases that contain a T000
    ''' table, returning that list. An empty list also shows a message, and an error shows its text
    ''' and returns DT as it stood.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L0
        Dim DT As New ArrayList, iTableCount As Integer
        Dim vTabelName() As String, sFrom As String = ""
        Dim vMustExistsTable(1) As String

        Dim iTableType As Integer, iIniCount As Integer
        Dim vConField() As String, vIni() As String, sSQL As String = ""
        Dim sResult As String = ""
        Dim strMasterConn As String = ""
        Dim Tmpvalue As Object
        If bolConWithServer = True Then
            strMasterConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            strMasterConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' The shared client is pointed at master here, so later queries reach a listed database
        ' only after OnLoadCorp or iniTranPar set their own connection string.
        mFormInfo.MyP8Client.ConnectionString = strMasterConn
        DT = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "T000", 0)
        If DT.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return DT
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return CType(DT, ArrayList)
    End Function
    ''' <summary>
    ''' Opens the database named by mDBName, fixes m_Owner for fn_TBName and returns the client list
    ''' from T000, with MANDT in column 0 and MANDT(MTEXT) in column 1, sorted by MANDT. Nothing is
    ''' returned when mDBName is empty or T000 has no rows.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo L0
        Dim sSQL As String
        Dim DT As DataTable = Nothing
        ' Presetting the result to Nothing makes every Exit Function below return Nothing.
        OnLoadCorp = DT
        If mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' Oracle and ODBC qualify tables with the database name; SQL Server and Sybase look up the
        ' user that owns T000 through sysobjects and sysusers on the new connection.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            m_Owner = mDBName
        Else
            sSQL = "select name from sysusers where uid in (select uid from sysobjects where name ='T000' and type ='U')"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            m_Owner = CStr(mFormInfo.MyP8Client.GetValue)
        End If

        ' The display text is joined with || on Oracle and ODBC and with + elsewhere; for MANDT
        ' 100 and MTEXT Test it reads 100(Test).
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            sSQL = "Select MANDT, MANDT || '(' || MTEXT || ')'"
        Else
            sSQL = "Select MANDT, MANDT + '(' + MTEXT + ')'"
        End If
        sSQL = sSQL & " from " & fn_TBName("T000")
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        DT = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            Exit Function
        Else
            Return DT
        End If
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return CType(DT, DataTable)
    End Function

    ''' <summary>
    ''' Runs on the connection and owner that OnLoadCorp has just set and returns every company in
    ''' T001, for all clients, ordered by BUKRS. Other code relies on the column order 0 BUKRS, 1
    ''' BUKRS(BUTXT), 2 KTOPL, 3 SPRAS, 4 MANDT. Nothing is returned when there are no rows.
    ''' </summary>
    Private Function OnLoadComp() As DataTable
        On Error GoTo L0
        Dim sSQL As String
        Dim DT As DataTable = Nothing
        OnLoadComp = DT
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            sSQL = "Select BUKRS , BUKRS || '(' || BUTXT || ')', KTOPL,SPRAS,MANDT"
        Else
            sSQL = "Select BUKRS , BUKRS + '(' + BUTXT + ')', KTOPL,SPRAS,MANDT"
        End If
        sSQL = sSQL & " from " & fn_TBName("T001")
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        DT = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            Exit Function
        Else
            Return DT
        End If
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return CType(DT, DataTable)
    End Function

    ''' <summary>
    ''' Qualifies a table with m_Owner and an optional alias: with owner X, fn_TBName("t134", "t")
    ''' gives "X.t134 t", and a name that already carries its alias, such as "KNA1 a", gives "X.KNA1
    ''' a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = m_Owner & "." & sTableName
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    '科目表下的科目
    Public Function OnLoadAcct() As DataTable
        ' Returns the charts from T004 as KTOPL, SAKLN and MANDT, the column order that
        ' OnLoadTree, OnLoadYear and iniTranPar index by. m_SPRAS is set here to the text "1", the
        ' language value that every text query compares against.
        On Error GoTo L0
        Dim sSQL As String
        Dim DT As New DataTable
        OnLoadAcct = DT
        m_SPRAS = 1
        sSQL = "Select KTOPL"

        sSQL = sSQL & ",SAKLN,MANDT"
        sSQL = sSQL & " from " & fn_TBName("T004")
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        ' From here on, errors no longer jump to L0. If T004 cannot be read, DT is still the empty
        ' table created above, and it gets one placeholder row with blank KTOPL and MANDT and
        ' SAKLN 10, so each company still gets one leaf.
        On Error Resume Next
        DT = mFormInfo.MyP8Client.GetDataTable
        If Err.Number <> 0 Then
            DT.Columns.Add("KTOPL")
            DT.Columns.Add("SAKLN")
            DT.Columns.Add("MANDT")
            Dim dr As DataRow = DT.NewRow
            dr(0) = ""
            dr(1) = 10
            dr(2) = ""
            DT.Rows.Add(dr)
        End If
        ' If the query returns Nothing without an error, the function returns the empty table
        ' assigned at the start, and OnLoadTree stops on its zero row count.
        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            Exit Function
        End If
        OnLoadAcct = DT
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return CType(DT, DataTable)
    End Function
    ''' <summary>
    ''' Ignores its arguments: the year list always runs from twenty years before to five years
    ''' after the current year, 26 years in all. It also recomputes m_SAKLN from vAcct, so vAcct
    ''' must be set before the call, as OnLoadTreeItem does.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        m_SAKLN = Val(vAcct.Item(1))   '科目长度
        If m_SAKLN < 10 Then m_SAKLN = 10
        iStartYear = DateAndTime.Year(Today) - 20
        iEndYear = DateAndTime.Year(Today) + 5
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function
    ''' <summary>
    ''' Ignores its argument and offers periods 1 to 16; the loop index 0 to 15 is shifted up by
    ''' one.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim I As Integer
        Dim arr As New ArrayList
        For I = 0 To 15
            arr.Add(I + 1)
        Next
        MyBase.OnLoadPeriod(arr)
    End Function

    ''' <summary>
    ''' Collects, for each checked leaf whose Tag is a DataRow, the database name from its
    ''' great-grandparent, and recurses into all other nodes. A database appears once per checked
    ''' leaf, so duplicates are kept.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        For Each nd As Windows.Forms.TreeNode In e.Nodes
            If nd.Checked = True AndAlso nd.Nodes.Count = 0 AndAlso nd.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(nd.Parent.Parent.Parent.Text)
            Else
                GetTranTable(nd, TmpdbArr)
            End If
        Next
    End Function


    ''' <summary>
    ''' Ignores the dbname list it receives and passes the base class the database names gathered
    ''' from the checked leaves instead.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        '取table
        Dim arr As New ArrayList
        GetTranTable(Me.TVItems, arr)

        MyBase.OnTranTableProc(arr, v)

    End Sub

    ''' <summary>
    ''' This walks the tree and exports every checked chart leaf (an AcctData row), searching other
    ''' nodes recursively. It runs inside WorkProc on the background worker.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each nd As Windows.Forms.TreeNode In e.Nodes
            ' Unlike GetTranTable, this test also requires the AcctData table name, so a company
            ' node without charts is never exported. The leaves run one after another, and each
            ' overwrites the shared fields before its export.
            If nd.Checked = True AndAlso nd.Nodes.Count = 0 AndAlso nd.Tag.GetType Is GetType(DataRow) AndAlso CType(nd.Tag, DataRow).Table.TableName = "AcctData" Then
                ' The result becomes True once a leaf is found at this level; WorkProc does not
                ' read it.
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the shared export context from a chart leaf the same way OnLoadTreeItem does. It also
    ''' points MyP8Client at the leaf's database, refreshes m_Owner and recomputes m_SAKLN, because
    ''' the export queries run on the client directly and the leaf may differ from the selected one.
    ''' All of this must be in place before MyBase.OnTranBatch, since the export queries read these
    ''' fields.
    ''' </summary>
    Private Function iniTranPar(ByVal e As Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        m_KTOPL = CType(e.Parent.Tag, DataRow).Item(2)  '科目表
        m_BUKRS = CType(e.Parent.Tag, DataRow).Item(0)   '公司
        m_MANDT = CType(e.Parent.Parent.Tag, String)  '客户
        sCompanyName = e.Parent.Text
        mDBName = e.Parent.Parent.Parent.Text
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            m_Owner = mDBName
        Else
            mFormInfo.MyP8Client.CommandText = "select name from sysusers where uid in (select uid from sysobjects where name ='T000' and type ='U')"
            m_Owner = CStr(mFormInfo.MyP8Client.GetValue)
        End If
        ' Same rule as OnLoadYear: a SAKLN below 10, or a blank one, becomes 10.
        m_SAKLN = Val(vAcct.Item(1))   '科目长度
        If m_SAKLN < 10 Then m_SAKLN = 10
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Starts the export and returns at once without waiting; CompleteProc reports the outcome.
    ''' Input is checked first, the export controls are disabled, and a new AsyncHelper with a
    ''' stepped progress display is created for this run.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If
        EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        ' Both handlers are attached before RunWorkerAsync so neither event can be missed; the
        ' helper is new on each run, so handlers from earlier runs are not attached to it.
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The total step count comes from ProgStepManage for this form; each export step calls
        ' AddStep once, and OnTranGLVoucher1 resets the count to its own number of segments.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker thread. Any exception becomes the message in e.Result for CompleteProc,
    ''' and Finally disposes the progress display whether the walk ends normally or not.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(Me.TVItems)

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after WorkProc. The controls are re-enabled first so the form is usable even after a
    ''' failure; a non-empty Result carries an error message and skips OnTranBatchOK.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Keeps mTypePos in step with CmbType, so OnMyTranProc picks the voucher method from the
    ''' current choice.
    ''' </summary>
    Private Sub CmbType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmbType.SelectedIndexChanged

        mTypePos = Me.CmbType.SelectedIndex
    End Sub

    ''' <summary>
    ''' Tells whether an export file type is enabled by looking up its numeric value in
    ''' mclsExportFileType.mArrExportFileType; each step in OnMyTranProc runs only when this returns
    ''' True.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Runs one export for the current leaf. It copies the year, periods, path and export info,
    ''' writes the definition file, and then runs the enabled financial steps (periods, project
    ''' types, projects, accounts, balances, vouchers) and the enabled inventory steps, in that
    ''' order. A step that fails or is stopped jumps to L10, and the function returns False without
    ''' calling OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1
        OnMyTranProc = False
        m_dbArr = Nothing

        ''''参数处理
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 2

        OnMyTranProc = False
        TranPgr.SetTipText("正在创建主文件...")
        ' The definition file gets the number of exported periods, EndPeriod - BegPeriod + 1, so
        ' periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, s, 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()
        ' Financial steps run only when iExportInfo contains the financial entry. Project types
        ' and projects come before accounts, whose partner-type column uses the same C and S
        ' letters.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then GoTo L10 '会计期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then GoTo L10 '项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then GoTo L10 '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then GoTo L10 '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then GoTo L10 '总帐余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                ' Index 0 exports vouchers with a single query through xExport_ToFile; any other
                ' index runs OnTranGLVoucher1, which writes Voucher.txt itself in BELNR segments.
                If Me.mTypePos = 0 Then
                    If Not OnTranGLVoucher() Then GoTo L10 '总帐凭证
                Else
                    If Not OnTranGLVoucher1() Then GoTo L10 '总帐凭证
                End If
            End If
        End If
        ' Inventory steps run only when the export info contains the inventory entry.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then GoTo L10 '存货分类
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then GoTo L10 '销售方式
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then GoTo L10 '存货档案
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then GoTo L10 '仓库档案
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then GoTo L10 '业务类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then GoTo L10 '进销存余额表 
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then GoTo L10 '进销存流水帐 
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) AndAlso Not OnTranIC_Buy() Then GoTo L10 '采购订货单 
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) AndAlso Not OnTranIC_Sale() Then GoTo L10 '销售订货单 
        End If
        ' Reached only when every enabled step has succeeded.
        mExportClass.OnExportOK()
        Return True
' A failed or stopped step jumps here; the export is not finished and False is returned.
L10:
        Exit Function
' Runtime errors from this method or from a step it calls land here; the message goes to the log
' in sTmpExportPath and the function returns False.
L1:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
    '会计期间
    Private Function OnTranPeriod() As Boolean
        ' Exports twelve monthly periods of CurYear through xExportPeriod. Like every step below,
        ' it returns False when the export call fails or TranPgr has been stopped; otherwise it
        ' adds one progress step and returns True.
        Dim SQL As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    '项目类型
    Private Function OnTranProjectType() As Boolean

        Dim SQL As String = ""
        OnTranProjectType = False
        ' OnTranAccount, OnTranGLBal and OnTranGLVoucher size their blank project columns by
        ' iMaxProjectCount. OnMyTranProc also sets it, for runs without this step.
        iMaxProjectCount = 2
        ' Yields at most two rows: C/KH when KNB1 has any row for the client and company, and
        ' S/GYS when LFB1 has any. DISTINCT collapses, for example, 300 KNB1 rows into a single C
        ' row, and a company with rows in neither table gives an empty result.
        SQL = "SELECT distinct 'C'"
        SQL = SQL & ",'KH'  as kh"
        SQL = SQL & " FROM  " & fn_TBName("KNB1")
        SQL = SQL & " where MANDT = '" & m_MANDT & "'"
        SQL = SQL & " and BUKRS = '" & m_BUKRS & "'"
        SQL = SQL & " union all"
        SQL = SQL & " SELECT distinct 'S'"
        SQL = SQL & ",'GYS' as gys"
        SQL = SQL & " FROM  " & fn_TBName("LFB1")
        SQL = SQL & " where MANDT = '" & m_MANDT & "'"
        SQL = SQL & " and BUKRS = '" & m_BUKRS & "'"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    '项目
    Private Function OnTranProject() As Boolean

        Dim SQL As String = ""
        OnTranProject = False
        ' Lists KNA1 entries joined to KNB1 as type C with KUNNR and NAME1, and LFA1 entries
        ' joined to LFB1 as type S with LIFNR and NAME1, both limited to the current client and
        ' company. The letters match OnTranProjectType, and ORDER BY 1,2 puts all C rows before
        ' the S rows, each sorted by code.
        SQL = "SELECT 'C'"
        SQL = SQL & ",a.KUNNR"
        SQL = SQL & ",a.NAME1"
        SQL = SQL & ",''"
        SQL = SQL & ",1"
        SQL = SQL & ",1"
        SQL = SQL & " FROM  " & fn_TBName("KNA1 a")
        SQL = SQL & " ," & fn_TBName("KNB1 b")
        SQL = SQL & " where a.MANDT=b.MANDT"
        SQL = SQL & " and  a.KUNNR=b.KUNNR"
        SQL = SQL & " and b.MANDT = '" & m_MANDT & "'"
        SQL = SQL & " and b.BUKRS = '" & m_BUKRS & "'"

        SQL = SQL & " union all"

        SQL = SQL & " SELECT 'S'"
        SQL = SQL & ",a.LIFNR"
        SQL = SQL & ",a.NAME1"
        SQL = SQL & ",''"
        SQL = SQL & ",1"
        SQL = SQL & ",1"
        SQL = SQL & " FROM  " & fn_TBName("LFA1 a ")
        SQL = SQL & " ," & fn_TBName("LFB1 b")
        SQL = SQL & " where  a.MANDT=b.MANDT"
        SQL = SQL & " and  a.LIFNR=b.LIFNR"
        SQL = SQL & " and b.MANDT = '" & m_MANDT & "'"
        SQL = SQL & " and b.BUKRS = '" & m_BUKRS & "'"
        SQL = SQL & " ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function


    '科目
    Private Function OnTranAccount() As Boolean
        Dim SQL As String = ""
        OnTranAccount = False
        '科目表中定位科目
        SQL = "select " & fn_Right("b.SAKNR", m_SAKLN)
        SQL = SQL & "," & xSQL_IsNull(m_DataBaseType, "max(case when t.SPRAS ='" & m_SPRAS & "' then t.TXT50  else null end)", fn_Right("b.SAKNR", m_SAKLN))
        ' The type column is 1 when XBILK is X, 5 when GVTYP is X and 6 otherwise, and XBILK wins
        ' when both are set; the next column is 1 or -1 based on XBILK alone.
        SQL = SQL & " ,case"

        SQL = SQL & " when a.XBILK='X' then 1"

        SQL = SQL & " when a.GVTYP='X' then 5"

        SQL = SQL & " else 6"
        SQL = SQL & " end"

        SQL = SQL & ",case when a.XBILK ='X' then 1 else -1 end"
        ' MITKZ K or D sets the flag to 1 and the project type to S or C, the letters used by
        ' OnTranProjectType; any other MITKZ gives 0 and a NULL type.
        SQL = SQL & " ,case when b.MITKZ='K' then 1 when b.MITKZ='D' then 1 else 0 end "
        SQL = SQL & " ,case when b.MITKZ='K' then 'S' when b.MITKZ='D' then 'C' end "
        ' One blank column per project slot, iMaxProjectCount of them, the same count that is
        ' passed to xExport_ToFile.
        For i = 1 To iMaxProjectCount
            SQL = SQL & ",''"
        Next

        SQL = SQL & " from " & fn_TBName("SKB1 b")
        SQL = SQL & " , " & fn_TBName("SKA1 a")
        SQL = SQL & " , " & fn_TBName("SKAT t")
        ' The three tables are joined on SAKNR, SKA1 and SKAT also on KTOPL, and limited to the
        ' current client, company, chart and language.
        SQL = SQL & " where b.MANDT='" & m_MANDT & "'"
        SQL = SQL & " and a.MANDT='" & m_MANDT & "'"
        SQL = SQL & " and t.MANDT='" & m_MANDT & "'"
        SQL = SQL & " and b.BUKRS='" & m_BUKRS & "'"
        SQL = SQL & " and a.KTOPL='" & m_KTOPL & "'"
        SQL = SQL & " and t.SPRAS='" & m_SPRAS & "'"
        SQL = SQL & " and b.SAKNR=a.SAKNR"
        SQL = SQL & " and a.SAKNR=t.SAKNR"
        SQL = SQL & " and a.KTOPL=t.KTOPL"
        ' Grouping merges duplicate rows so each account appears once.
        SQL = SQL & " group by b.SAKNR,a.XBILK,a.GVTYP,b.MITKZ"
        SQL = SQL & " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, SQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function


    ''' <summary>
    ''' Exports balances from GLT0 in one of two layouts, chosen by OnIsZZGLBal. Both read rows with
    ''' RRCTY '0' for the current client, company and year, and build the opening balance as HSLVT
    ''' plus the HSLnn columns of the earlier periods.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim SQL As String = ""
        Dim c As Integer
        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Runs one query per period; the first period calls xExport_ToFile with False and
            ' later periods with True. For period 3 the opening balance is sum(HSLVT) + sum(HSL01)
            ' + sum(HSL02), and the movements come from HSL03.
            For i = BegPeriod To EndPeriod
                SQL = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                SQL = SQL & " from("
                SQL = SQL & "select " & fn_Right("RACCT", m_SAKLN) & " KM"
                SQL = SQL & " ," & i & " QJ"
                SQL = SQL & " ,sum(HSLVT)"
                ' Uses c rather than i, because i is the period loop variable and a class field.
                For c = 1 To i - 1
                    SQL = SQL & " + sum(HSL" & Format(c, "00") & ")"
                Next
                SQL = SQL & " QCYE"
                SQL = SQL & " ,0 QCSL"
                SQL = SQL & " ,0 JFFS"
                SQL = SQL & " ,0 DFFS"
                SQL = SQL & " ,0 JFSL"
                SQL = SQL & " ,0 DFSL"
                SQL = SQL & " From " & fn_TBName("GLT0")
                SQL = SQL & " where RCLNT='" & m_MANDT & "'"
                SQL = SQL & " and BUKRS='" & m_BUKRS & "'"
                SQL = SQL & " and RRCTY='0'"
                SQL = SQL & " and RYEAR='" & CurYear & "'"
                SQL = SQL & " group by RACCT,2"

                SQL = SQL & " Union all"

                SQL = SQL & " select " & fn_Right("RACCT", m_SAKLN) & " KM"
                SQL = SQL & " ," & i & " QJ"
                SQL = SQL & " ,0 QCYE"
                SQL = SQL & " ,0 QCSL"
                ' The debit movement is HSLnn when DRCRK is S, and the credit is its absolute
                ' value when DRCRK is H. The outer query sums these per account and period,
                ' together with the opening balance from the first half of the union.
                SQL = SQL & " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                SQL = SQL & " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"
                SQL = SQL & " ,0 JFSL"
                SQL = SQL & " ,0 DFSL"

                SQL = SQL & " From " & fn_TBName("GLT0")
                SQL = SQL & " where RCLNT='" & m_MANDT & "'"
                SQL = SQL & " and BUKRS='" & m_BUKRS & "'"
                SQL = SQL & " and RRCTY='0'"
                SQL = SQL & " and RYEAR='" & CurYear & "'"

                SQL = SQL & ") a"
                SQL = SQL & " group by a.KM,a.QJ"
                SQL = SQL & " Order By 1,2"

                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, TranPgr, True, 1, "") Then Exit Function
                End If
            Next
            ' Only one progress step is added for all periods, after the loop.
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            ' The other layout gives one row per account: the cut account number, iMaxProjectCount
            ' blank columns, the balance before BegPeriod and a 0. BegPeriod 1 leaves only
            ' sum(HSLVT).
            SQL = "select " & fn_Right("RACCT", m_SAKLN)
            For i = 1 To iMaxProjectCount
                SQL = SQL & " ,''"
            Next
            SQL = SQL & " ,sum(HSLVT)"
            For i = 1 To BegPeriod - 1
                SQL = SQL & " + sum(HSL" & Format(i, "00") & ")"
            Next
            SQL = SQL & " ,0"

            SQL = SQL & " From " & fn_TBName("GLT0")
            SQL = SQL & " where RCLNT='" & m_MANDT & "'"
            SQL = SQL & " and BUKRS='" & m_BUKRS & "'"
            SQL = SQL & " and RRCTY='0'"
            SQL = SQL & " and RYEAR='" & CurYear & "'"
            SQL = SQL & " group by RACCT"
            SQL = SQL & " Order By 1"
            ' Adds the blank columns to the sort, so with two project slots the order becomes
            ' 1,2,3.
            For i = 1 To iMaxProjectCount
                SQL = SQL & "," & i + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds one query over the six line-item tables BSAS, BSIS, BSAD, BSID, BSAK and BSIK for the
    ''' current client, company and year, excluding BSTAT S, and exports it as one file. The partner
    ''' column DWLNR is blank for BSAS and BSIS, KUNNR for BSAD and BSID, and LIFNR for BSAK and
    ''' BSIK.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim SQL As String = ""
        OnTranGLVoucher = False
        SQL = "select '' "
        ' Output columns: blank, posting date as yyyy-mm-dd, MONAT, BLART, BELNR, 0, cut account,
        ' partner, project blanks, SGTXT, debit, credit, two zeros, a blank and BUZEI.
        SQL = SQL & "," & fn_ToDate("BUDAT")
        SQL = SQL & ",MONAT"
        SQL = SQL & ",BLART"
        SQL = SQL & ",BELNR"
        SQL = SQL & ",0"
        SQL = SQL & "," & fn_Right("HKONT", m_SAKLN)
        SQL = SQL & ",max(DWLNR)"
        ' The partner already fills the first project slot, so only iMaxProjectCount - 1 blanks
        ' follow; with two slots that is one.
        For i = 2 To iMaxProjectCount
            SQL = SQL & ",''"
        Next
        SQL = SQL & ",SGTXT"
        SQL = SQL & ",case when SHKZG = 'S' then DMBTR else 0 end"
        SQL = SQL & ",case when SHKZG = 'H' then DMBTR else 0 end"
        SQL = SQL & ",0"
        SQL = SQL & ",0"
        SQL = SQL & ",''"
        SQL = SQL & ",BUZEI"
        SQL = SQL & " from ("

        SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,HKONT,'' DWLNR,SGTXT,SHKZG,DMBTR,BUZEI"
        SQL = SQL & " from " & fn_TBName("BSAS")
        SQL = SQL & " where MANDT='" & m_MANDT & "' "
        SQL = SQL & " and BUKRS ='" & m_BUKRS & "' "
        SQL = SQL & " and GJAHR = '" & CurYear & "' "
        SQL = SQL & " and BSTAT <> 'S'"
        ' Periods are compared as two-digit text, so periods 1 to 3 become MONAT between '01' and
        ' '03'.
        SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

        SQL = SQL & vbNewLine & " Union All"

        SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,HKONT,'' DWLNR,SGTXT,SHKZG,DMBTR,BUZEI"
        SQL = SQL & " from " & fn_TBName("BSIS")
        SQL = SQL & " where MANDT='" & m_MANDT & "' "
        SQL = SQL & " and BUKRS ='" & m_BUKRS & "' "
        SQL = SQL & " and GJAHR = '" & CurYear & "' "
        SQL = SQL & " and BSTAT <> 'S'"
        SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

        SQL = SQL & vbNewLine & " Union All"

        SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,HKONT,KUNNR DWLNR,SGTXT,SHKZG,DMBTR,BUZEI"
        SQL = SQL & " from " & fn_TBName("BSAD")
        SQL = SQL & " where MANDT='" & m_MANDT & "' "
        SQL = SQL & " and BUKRS ='" & m_BUKRS & "' "
        SQL = SQL & " and GJAHR = '" & CurYear & "' "
        SQL = SQL & " and BSTAT <> 'S'"
        SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

        SQL = SQL & vbNewLine & " Union All"

        SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,HKONT,KUNNR DWLNR,SGTXT,SHKZG,DMBTR,BUZEI"
        SQL = SQL & " from " & fn_TBName("BSID")
        SQL = SQL & " where MANDT='" & m_MANDT & "' "
        SQL = SQL & " and BUKRS ='" & m_BUKRS & "' "
        SQL = SQL & " and GJAHR = '" & CurYear & "' "
        SQL = SQL & " and BSTAT <> 'S'"
        SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

        SQL = SQL & vbNewLine & " Union All"

        SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,HKONT,LIFNR  DWLNR,SGTXT,SHKZG,DMBTR,BUZEI"
        SQL = SQL & " from " & fn_TBName("BSAK")
        SQL = SQL & " where MANDT='" & m_MANDT & "' "
        SQL = SQL & " and BUKRS ='" & m_BUKRS & "' "
        SQL = SQL & " and GJAHR = '" & CurYear & "' "
        SQL = SQL & " and BSTAT <> 'S'"
        SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

        SQL = SQL & vbNewLine & " Union All"

        SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,HKONT,LIFNR  DWLNR,SGTXT,SHKZG,DMBTR,BUZEI"
        SQL = SQL & " from " & fn_TBName("BSIK")
        SQL = SQL & " where MANDT='" & m_MANDT & "' "
        SQL = SQL & " and BUKRS ='" & m_BUKRS & "' "
        SQL = SQL & " and GJAHR = '" & CurYear & "' "
        SQL = SQL & " and BSTAT <> 'S'"
        SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

        SQL = SQL & ") v"
        If Me.mTypePos = 0 Then
            ' Rows that are equal in every grouped column across the six tables collapse into one,
            ' keeping the greatest partner code.
            SQL = SQL & " group by BUDAT,MONAT,BLART,BELNR,BUZEI,HKONT,SGTXT,SHKZG,DMBTR"
        End If
        ' Sorted by MONAT, BLART, BELNR and then BUZEI, so the lines of each voucher stay together
        ' in line order.
        SQL = SQL & vbNewLine & " order by 3,4,5,v.BUZEI"
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            ' SQL Server joins text with +, so any || left in the text is replaced.
            SQL = Replace(SQL, "||", "+")
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Writes Voucher.txt itself instead of using xExport_ToFile, running one query per BELNR
    ''' prefix read from p8sap.ini. k numbers the vouchers across all segments, and i counts the
    ''' lines written for the log.
    ''' </summary>
    Private Function OnTranGLVoucher1() As Boolean
        Dim SQL As String = ""
        Dim TmpData As DataTable
        Dim i As Long, j As Long, k As Long
        OnTranGLVoucher1 = False
        Dim sOutFile As String = "", oFile As StreamWriter
        Dim arrVoucher As ArrayList, strovoucher As String = ""
        Dim ilovoucher As Long = 0
        Dim strcvoucher As String = ""
        Dim ilcvoucher As Long = 0
        Dim strovoucherNo As String = ""
        Dim strcvoucherNo As String = ""
        Dim strBuzei As String = ""
        Dim strvoucher As String
        i = 0
        j = 0
        k = 0
        OnTranGLVoucher1 = False
        strvoucher = ""

        arrVoucher = New ArrayList
        OnTranGLVoucher1 = False
        TranPgr.SetTipText("正在搜索会计凭证...")
        TranPgr.SetProgressValue(0)
        ' The segment count comes from key 段数 and each prefix from 段1, 段2 and so on in section 分段.
        ' With a count of 0 the segment loop below does not run, and nothing is added to
        ' Voucher.txt.
        j = xFormat(xReadProFile(clsFile.SupportPath & "\p8sap.ini", "分段", "段数"), clsComm.iDataFormat.iInteger, Nothing, 0)
        If j <> 0 Then
            For k = 1 To j
                arrVoucher.Add(xFormat(xReadProFile(clsFile.SupportPath & "\p8sap.ini", "分段", "段" & CStr(k)), clsComm.iDataFormat.iString, Nothing, 0))
            Next
        End If
        sOutFile = sExportPath & "\Voucher.txt"
        i = 0
        k = 0
        ' The file is opened for appending with the system default encoding, so an existing
        ' Voucher.txt is extended rather than replaced.
        oFile = New StreamWriter(sOutFile, True, System.Text.Encoding.Default)
        Try
        ' The progress bar is reset to one step per segment.
        TranPgr.SetProgressStep(CInt(j), 0)
        TranPgr.SetTipText("正在导出会计凭证...")
        For kk As Long = 0 To j - 1
            SQL = "select '' "
            SQL = SQL & "," & fn_ToDate("BUDAT")
            SQL = SQL & ",MONAT"
            SQL = SQL & ",BLART"
            SQL = SQL & ",BELNR"
            SQL = SQL & ",0"
            SQL = SQL & "," & fn_Right("hkont", m_SAKLN)
            SQL = SQL & ",max(DWLNR)"
            SQL = SQL & ",sgtxt"
            SQL = SQL & ",case when shkzg = 'S' then dmbtr else 0 end"
            SQL = SQL & ",case when shkzg = 'H' then dmbtr else 0 end"
            SQL = SQL & ",0"
            SQL = SQL & ",0"
            SQL = SQL & ",''"
            SQL = SQL & ",buzei"
            SQL = SQL & " from ("
            '普通会计凭证---财务不做预付冲应收、预收冲应付的业务
            SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,hkont,'' DWLNR,sgtxt,shkzg,dmbtr,buzei,1 ord"
            SQL = SQL & " from " & fn_TBName("BSAS")
            SQL = SQL & " where mandt='" & m_MANDT & "' "
            SQL = SQL & " and bukrs ='" & m_BUKRS & "' "
            If j <> 0 Then
                ' Each segment keeps only voucher numbers that start with its prefix; prefixes 1
                ' and 2, for example, split the vouchers into two queries.
                SQL = SQL & " and BELNR like '" & arrVoucher(kk) & "%'"
            End If
            SQL = SQL & " and gjahr = '" & CurYear & "' "
            SQL = SQL & " and bstat <> 'S'"
            SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

            SQL = SQL & vbNewLine & " Union All"
            ' The number in the last column tags the source table; the outer query does not select
            ' it.
            SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,hkont,'' DWLNR,sgtxt,shkzg,dmbtr,buzei,4"
            SQL = SQL & " from " & fn_TBName("BSIS")
            SQL = SQL & " where mandt='" & m_MANDT & "' "
            SQL = SQL & " and bukrs ='" & m_BUKRS & "' "
            If j <> 0 Then
                SQL = SQL & " and BELNR like '" & arrVoucher(kk) & "%'"
            End If
            SQL = SQL & " and gjahr = '" & CurYear & "' "
            SQL = SQL & " and bstat <> 'S'"
            SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

            SQL = SQL & vbNewLine & " Union All"
            SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,hkont,KUNNR DWLNR,sgtxt,shkzg,dmbtr,buzei,2"
            SQL = SQL & " from " & fn_TBName("BSAD")
            SQL = SQL & " where mandt='" & m_MANDT & "' "
            SQL = SQL & " and bukrs ='" & m_BUKRS & "' "
            If j <> 0 Then
                SQL = SQL & " and BELNR like '" & arrVoucher(kk) & "%'"
            End If
            SQL = SQL & " and gjahr = '" & CurYear & "' "
            SQL = SQL & " and bstat <> 'S'"
            SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

            SQL = SQL & vbNewLine & " Union All"
            SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,hkont,KUNNR DWLNR,sgtxt,shkzg,dmbtr,buzei,5"
            SQL = SQL & " from " & fn_TBName("BSID")
            SQL = SQL & " where mandt='" & m_MANDT & "' "
            SQL = SQL & " and bukrs ='" & m_BUKRS & "' "
            If j <> 0 Then
                SQL = SQL & " and BELNR like '" & arrVoucher(kk) & "%'"
            End If
            SQL = SQL & " and gjahr = '" & CurYear & "' "
            SQL = SQL & " and bstat <> 'S'"
            SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

            SQL = SQL & vbNewLine & " Union All"
            SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,hkont,LIFNR DWLNR,sgtxt,shkzg,dmbtr,buzei,3"
            SQL = SQL & " from " & fn_TBName("BSAK")
            SQL = SQL & " where mandt='" & m_MANDT & "' "
            SQL = SQL & " and bukrs ='" & m_BUKRS & "' "
            If j <> 0 Then
                SQL = SQL & " and BELNR like '" & arrVoucher(kk) & "%'"
            End If
            SQL = SQL & " and gjahr = '" & CurYear & "' "
            SQL = SQL & " and bstat <> 'S'"
            SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

            SQL = SQL & vbNewLine & " Union All"
            SQL = SQL & vbNewLine & " select BUDAT,MONAT,BLART,BELNR,hkont,LIFNR DWLNR,sgtxt,shkzg,dmbtr,buzei,6"
            SQL = SQL & " from " & fn_TBName("BSIK")
            SQL = SQL & " where mandt='" & m_MANDT & "' "
            SQL = SQL & " and bukrs ='" & m_BUKRS & "' "
            If j <> 0 Then
                SQL = SQL & " and BELNR like '" & arrVoucher(kk) & "%'"
            End If
            SQL = SQL & " and gjahr = '" & CurYear & "' "
            SQL = SQL & " and bstat <> 'S'"
            SQL = SQL & " and MONAT between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间

            SQL = SQL & ") v"
            SQL = SQL & vbNewLine & " group by BUDAT,MONAT,BLART,BELNR,buzei,hkont,sgtxt,shkzg,dmbtr"
            ' Ordered by BELNR, then the blank column, then BUZEI.
            SQL = SQL & vbNewLine & " order by 5,14,15"
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                SQL = Replace(SQL, "||", "+")
            End If

            TranPgr.SetTipText("正在导出会计凭证 " & arrVoucher(kk) & " (" & i & ") ...")
            mFormInfo.MyP8Client.CommandText = SQL
            TmpData = mFormInfo.MyP8Client.GetDataTable
            ' The previous-voucher keys are cleared for each segment. The type is never blank
            ' after the default set below, so the first row of each segment always starts a new
            ' voucher.
            strovoucher = ""
            strovoucherNo = ""
            strBuzei = ""
            For ll As Long = 0 To TmpData.Rows.Count - 1
                ilcvoucher = xFormat(TmpData.Rows(ll).Item(2), clsComm.iDataFormat.iInteger, Nothing, 0)
                strcvoucher = xFormat(TmpData.Rows(ll).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                If strcvoucher = "" Then
                    strcvoucher = "记帐"
                End If
                strcvoucherNo = CStr(IIf(IsDBNull(TmpData.Rows(ll).Item(4)), "", xFormat(TmpData.Rows(ll).Item(4), clsComm.iDataFormat.iString, Nothing, 255)))
                ' A row starts a new voucher when its period, type or number differs from the
                ' previous row; k then grows by one and the row's BUZEI is remembered.
                If ilovoucher <> ilcvoucher Or strovoucher <> strcvoucher Or strovoucherNo <> strcvoucherNo Then
                    k = k + 1
                    ilovoucher = ilcvoucher
                    strovoucher = strcvoucher
                    strovoucherNo = strcvoucherNo
                    strBuzei = xFormat(TmpData.Rows(ll).Item(14), clsComm.iDataFormat.iString, "", 255)
                Else
                    If xFormat(TmpData.Rows(ll).Item(14), clsComm.iDataFormat.iString, "", 255) = strBuzei Then
                        Continue For
                    Else
                        strBuzei = xFormat(TmpData.Rows(ll).Item(14), clsComm.iDataFormat.iString, "", 255)
                    End If
                End If
                ' Tab-separated layout: voucher number, date, period, type of up to 255
                ' characters, number, the 0 column, account, partner, five empty fields, text,
                ' debit and credit with two decimals, the two zeros with four decimals, and the
                ' trailing blank column.
                strvoucher = CStr(k)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(1), clsComm.iDataFormat.iDate, Nothing, 0)
                strvoucher = strvoucher & vbTab & ilcvoucher
                strvoucher = strvoucher & vbTab & Strings.Left(strcvoucher, 255)
                strvoucher = strvoucher & vbTab & strcvoucherNo
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(5), clsComm.iDataFormat.iInteger, 0, 0)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(6), clsComm.iDataFormat.iString, Nothing, 255)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(7), clsComm.iDataFormat.iString, Nothing, 255)

                ' Space(5) turned into five tabs, together with the tab before the text, leaves
                ' five empty fields between partner and text.
                strvoucher = strvoucher & Replace(Space(5), " ", vbTab)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(8), clsComm.iDataFormat.iString, Nothing, 255)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(9), clsComm.iDataFormat.iDouble, 0, 2)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(10), clsComm.iDataFormat.iDouble, 0, 2)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(11), clsComm.iDataFormat.iDouble, 0, 4)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(12), clsComm.iDataFormat.iDouble, 0, 4)
                strvoucher = strvoucher & vbTab & xFormat(TmpData.Rows(ll).Item(13), clsComm.iDataFormat.iString, Nothing, 255)
                oFile.WriteLine(strvoucher)
                i = i + 1
                ' i counts lines written over all segments; the tip text is refreshed every 1000
                ' of them and again after each segment.
                If (i Mod 1000 = 0) Then
                    TranPgr.SetTipText("正在导出会计凭证 " & arrVoucher(kk) & " (" & i & ") ...")
                End If
                TranPgr.SetProgressValue(TmpData.Rows.Count, ll)
                ' A stop ends the row loop. The check after the segment then logs the interruption
                ' and ends the segment loop too, and the file is still closed and logged below.
                If TranPgr.Stoped Then Exit For

            Next
            TranPgr.SetTipText("正在导出会计凭证 " & arrVoucher(kk) & " (" & i & ") ...")
            TranPgr.AddStep()
            If TranPgr.Stoped Then
                clsFile.xWriteLogs(sExportPath, "导出会计凭证出错: 用户中断导出!", True)
                Exit For
            End If
        Next
        Catch
            ' On any error the writer is closed before the exception is rethrown, where the error
            ' handler of OnMyTranProc writes it to the log.
            oFile.Close()
            Throw
        End Try
        oFile.Flush()
        oFile.Close()
        oFile = Nothing
        ' The file goes to DoExchange only after the writer has been flushed and closed.
        clsComm.DoExchange(sOutFile)
        ' Skipped duplicate rows are not part of this count.
        clsFile.xWriteLogs(sExportPath, "导出会计凭证记录数: " & i, True)
        OnTranGLVoucher1 = True
        Exit Function
    End Function

    '存货分类
    Private Function OnTranICCate() As Boolean
        Dim SQL As String = ""
        OnTranICCate = False
        ' Exports each category from t134 with its t134t text in language m_SPRAS for the current
        ' client, followed by a blank and two 1 columns.
        SQL = "select t.mtart,tt.mtbez,'',1,1 from " & fn_TBName("t134", "t") & " ," & fn_TBName("t134t", "tt") & _
           " where t.mtart = tt.mtart and t.mandt=tt.mandt and t.mandt='" & m_MANDT & "'and tt.SPRAS='" & m_SPRAS & "'" & _
           " order by 1"
        '开始执行查询

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    Private Function OnTranICType() As Boolean
        Dim SQL As String = ""
        OnTranICType = False
        SQL = " "
        ' Runs no query; xExportZeroFile produces the file.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranICItem() As Boolean
        Dim SQL As String = ""
        OnTranICItem = False
        ' One row per MARA entry: MATNR, MAKTX text, MTART, two blanks, unit text MSEHL, three
        ' zeros and 3.
        SQL = "select m.matnr,t.maktx,m.mtart,'','',tt.msehl,0,0,0,3 "
        SQL = SQL & " from " & fn_TBName("mara", "m") & " ," & fn_TBName("makt", "t") & " ," & fn_TBName("t006A", "tt")
        SQL = SQL & " where m.matnr = t.matnr "
        ' The unit text is joined as an outer join, written with (+) on Oracle and ODBC and with
        ' *= on the other types.
        If m_DataBaseType = eDataBaseType.eDB_Oracle OrElse m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            SQL = SQL & " and  m.meins = tt.msehi(+) "
        Else
            SQL = SQL & " and  m.meins *= tt.msehi "
        End If

        SQL = SQL & " and t.SPRAS='" & m_SPRAS & "' "
        SQL = SQL & " and t.SPRAS=tt.SPRAS and m.mandt=t.mandt and m.mandt=tt.mandt "
        SQL = SQL & " and m.mandt='" & m_MANDT & "'  order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranICStock() As Boolean
        Dim SQL As String = ""
        OnTranICStock = False
        ' Warehouses are filtered by client only, not by company.
        SQL = "select lgort,lgobe from " & fn_TBName("t001l") & " where mandt='" & m_MANDT & "' order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    Private Function OnTranICBussType() As Boolean
        Dim SQL As String = ""
        OnTranICBussType = False
        ' Each distinct BWART and SHKZG pair in MSEG for the client and year becomes one business
        ' type. Its code is BWART followed by SHKZG, its name is BTEXT from t156ht plus -0 for S
        ' and -1 otherwise, and its flag is 0 for S and 1 otherwise. Example: BWART X1 with SHKZG
        ' S gives code X1S, name BTEXT-0 and flag 0.
        SQL = " select ywlx"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            SQL = SQL & ",t156ht.btext || decode(shkzg,'S','-0','-1'),decode(shkzg,'S',0,1) from"
            SQL = SQL & " (select distinct mseg.bwart || mseg.shkzg as ywlx"
        Else
            SQL = SQL & ",t156ht.btext + case when shkzg='S' then '-0' else '-1' end ,case when shkzg='S' then 0 else 1 end from"
            SQL = SQL & " (select distinct mseg.bwart + mseg.shkzg as ywlx"
        End If
        SQL = SQL & ",mseg.bwart,mseg.mandt,mseg.shkzg"
        SQL = SQL & " from " & fn_TBName("mseg") & " where mandt='" & m_MANDT & "' and mjahr='" & CurYear & "') mg"
        SQL = SQL & " ," & fn_TBName("t156ht")
        SQL = SQL & " Where mg.bwart = t156ht.bwart And mg.mandt = t156ht.mandt"
        SQL = SQL & " and mg.mandt='" & m_MANDT & "' and t156ht.SPRAS='" & m_SPRAS & "'"
        SQL = SQL & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranICBal() As Boolean
        Dim SQL As String = ""
        OnTranICBal = False
        ' Like OnTranICType, it writes its file through xExportZeroFile without a query.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranICList() As Boolean
        Dim SQL As String = ""
        OnTranICList = False
        ' One row per MSEG line of the company's MKPF documents in CurYear, joined on client,
        ' document number and year.
        SQL = "select ''"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            ' The movement code is BWART plus SHKZG, the same code OnTranICBussType builds; BLDAT
            ' is treated as eight-character yyyymmdd text and turned into yyyy-mm-dd.
            SQL = SQL & ",m.bwart || shkzg,p.mblnr,to_date(p.bldat,'YYYY-MM-DD')"
        Else
            SQL = SQL & ",m.bwart + shkzg,p.mblnr,substring(p.bldat,1,4) + '-'+ substring(p.bldat,5,2) + '-' + substring(p.bldat,7,2)"
        End If
        SQL = SQL & ",m.umlgo,m.lgort,"
        ' The partner name comes from KNA1 when KUNNR is not blank and from LFA1 otherwise.
        SQL = SQL & " case when m.kunnr<>' ' then (select name1 from " & fn_TBName("kna1") & "  where m.kunnr = kna1.kunnr and m.mandt=kna1.mandt and kna1.SPRAS='" & m_SPRAS & "') "
        SQL = SQL & " else (select name1 from " & fn_TBName("lfa1") & "  where lfa1.lifnr = m.lifnr and m.mandt=lfa1.mandt and lfa1.SPRAS='" & m_SPRAS & "') end ,"
        ' The unit price is DMBTR / ERFMG, and 0 when ERFMG is 0, so no division by zero occurs.
        SQL = SQL & " m.matnr,case when m.erfmg<>0 then m.dmbtr/m.erfmg else 0 end ,"
        SQL = SQL & " m.erfmg , m.dmbtr, 0, 0, m.sgtxt, p.usnam, m.ZEILE"
        SQL = SQL & " from " & fn_TBName("mkpf", "p") & " ," & fn_TBName("mseg", "m")
        SQL = SQL & " where p.mandt=m.mandt and p.mblnr=m.mblnr and m.MJAHR=p.MJAHR and m.BUKRS='" & m_BUKRS & "' and p.mandt='" & m_MANDT & "' and m.MJAHR='" & CurYear & "'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            ' Periods are matched on characters 5 and 6 of BLDAT as two-digit text.
            SQL = SQL & " and substr(p.bldat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间
        Else
            SQL = SQL & " and substring(p.bldat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间
        End If
        ' Sorted by MBLNR (column 3) and then ZEILE (column 16).
        SQL = SQL & " order by 3,16"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    Private Function OnTranIC_Buy() As Boolean
        Dim SQL As String = ""
        OnTranIC_Buy = False
        '订单日期,采购类型,订单编码,供应商编号,供应商名称
        '币种,行号,物料号,数量,单位,原币单价,原币金额,本位币单价,本位币金额
        '预计入库日期,累计入库量，已开票数量,收料单号,备注,录单人员
        SQL = " select ''"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            SQL = SQL & ",to_date(ko.bedat,'YYYY-MM-DD')"
        Else
            SQL = SQL & ",substring(ko.bedat,1,4) + '-'+ substring(ko.bedat,5,2) + '-' + substring(ko.bedat,7,2)"
        End If
        SQL = SQL & ",ko.bsart,ko.ebeln,'',"
        ' The name, currency text and unit text come from scalar subqueries in language m_SPRAS,
        ' so a missing text gives NULL instead of dropping the row.
        SQL = SQL & " (select name1 from " & fn_TBName("lfa1") & " where lfa1.lifnr = ko.lifnr and ko.mandt=lfa1.mandt and lfa1.SPRAS='" & m_SPRAS & "'),"
        SQL = SQL & "(select ktext from " & fn_TBName("tcurt") & " where ko.waers = tcurt.waers and tcurt.SPRAS='" & m_SPRAS & "' and  ko.mandt=tcurt.mandt)"
        SQL = SQL & ",ko.wkurs,po.matnr,po.menge,"
        SQL = SQL & "(select msehl from " & fn_TBName("t006A") & " where po.meins = t006A.msehi and ko.mandt=t006A.mandt and t006A.SPRAS='" & m_SPRAS & "'),po.netpr,po.brtwr,0,0,0,'','',ko.ernam"
        SQL = SQL & " from " & fn_TBName("ekko", "ko") & "," & fn_TBName("ekpo", "po")
        SQL = SQL & " where ko.ebeln = po.ebeln and ko.bukrs = po.bukrs and ko.mandt = po.mandt"
        ' Only documents with BSTYP F of the current company and client are taken; the year and
        ' period come from characters 1–4 and 5–6 of BEDAT.
        SQL = SQL & " and po.bukrs='" & m_BUKRS & "'and ko.mandt='" & m_MANDT & "' and ko.bstyp='F'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            SQL = SQL & " and substr(ko.bedat,1,4)='" & CurYear & "'"
            SQL = SQL & " and substr(ko.bedat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间
        Else
            SQL = SQL & " and substring(ko.bedat,1,4)='" & CurYear & "'"
            SQL = SQL & " and substring(ko.bedat,5,2)  between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间
        End If
        SQL = SQL & " order by ko.ebeln"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function
    Private Function OnTranIC_Sale() As Boolean
        Dim SQL As String = ""
        OnTranIC_Sale = False
        ' Exports order lines from VBAK and VBAP with VBTYP C. The company filter reaches the
        ' orders through TVKO on VKORG, and the year and period come from characters 1–4 and 5–6
        ' of AUDAT; rows are sorted by VBELN and POSNR.
        SQL = " select ''"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            SQL = SQL & ",to_date(k.audat,'YYYY-MM-DD')"
        Else
            SQL = SQL & ",substring(k.audat,1,4) + '-'+ substring(k.audat,5,2) + '-' + substring(k.audat,7,2)"
        End If
        SQL = SQL & ",k.auart,k.vbeln,'',"
        SQL = SQL & " (select name1 from " & fn_TBName("kna1") & " where kna1.kunnr = k.kunnr and k.mandt=kna1.mandt and kna1.SPRAS='" & m_SPRAS & "'),"
        SQL = SQL & " (select ktext from " & fn_TBName("tcurt") & " where o.waers = tcurt.waers and tcurt.SPRAS='" & m_SPRAS & "' and o.mandt=tcurt.mandt)"
        SQL = SQL & "  ,0,p.matnr,p.kwmeng,"
        SQL = SQL & " (select msehl from " & fn_TBName("t006A") & " where p.vrkme = t006A.msehi and p.mandt=t006A.mandt and t006A.SPRAS='" & m_SPRAS & "'),p.netpr,p.netwr,0,0,0,p.arktx,'',k.ernam"
        SQL = SQL & " from " & fn_TBName("vbak", "k") & " ," & fn_TBName("vbap", "p") & " ," & fn_TBName("tvko", "o")
        SQL = SQL & " where k.vbeln = p.vbeln and k.mandt = p.mandt "
        SQL = SQL & " and o.vkorg=k.vkorg and o.mandt = k.mandt and o.bukrs='" & m_BUKRS & "' and k.mandt='" & m_MANDT & "'and k.vbtyp='C'"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            SQL = SQL & " and substr(k.audat,1,4)='" & CurYear & "'"
            SQL = SQL & " and substr(k.audat,5,2) between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间
        Else
            SQL = SQL & " and substring(k.audat,1,4)='" & CurYear & "'"
            SQL = SQL & " and substring(k.audat,5,2) between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'" '过滤期间
        End If
        SQL = SQL & "  order by k.vbeln,p.posnr"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, SQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        Return True
    End Function

    ''' <summary>
    ''' Returns SQL that keeps the last iLen characters of a column. For Oracle with iLen 10 and a
    ''' 12-character value it becomes substr(f, length(f) - 9, 10), which starts at character 3; SQL
    ''' Server, ODBC and Sybase use right(f, 10). Here ODBC is grouped with SQL Server, while most
    ''' other builders group it with Oracle.
    ''' </summary>
    Private Function fn_Right(ByVal sFiledName As String, ByVal iLen As Integer) As String
        fn_Right = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            fn_Right = "substr(" & sFiledName & ", length(" & sFiledName & ") - " & iLen - 1 & ", " & iLen & ")"
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Or m_DataBaseType = eDataBaseType.eDB_Sybase Then
            fn_Right = "right(" & sFiledName & " , " & iLen & ")"
        End If
    End Function

    '返回 ：月、日需要补零
    Private Function fn_ToDate(ByVal sFiledName As String)
        ' Returns SQL that turns eight-character yyyymmdd text into yyyy-mm-dd, so ABCDEFGH
        ' becomes ABCD-EF-GH. It joins with || on Oracle and ODBC and with + on SQL Server and
        ' Sybase.
        fn_ToDate = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_ODBC_Dns Then
            fn_ToDate = "substr(" & sFiledName & ", 1,4) || '-' || substr(" & sFiledName & ", 5,2) || '-' || substr(" & sFiledName & ", 7,2)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Or m_DataBaseType = eDataBaseType.eDB_Sybase Then
            fn_ToDate = "left(" & sFiledName & ",4) + '-' + substring(" & sFiledName & ", 5,2) + '-' + substring(" & sFiledName & ",7,2)"
        End If
    End Function


    Private Sub frmSAPR3_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' This restores the link type that OnLoadTree may have switched to ODP.
        xSetOracleLinkType(eOracleLinkType.None)
    End Sub
End Class
