' Exports general-ledger data from an Oracle financial database into the export files of the
' inherited form framework. The loaders form a chain and must run in order, since each reads what
' the one before stored. OnLoadDB fills vDB with candidate databases or owners. OnLoadCorp picks
' one and fills vCorp, OnLoadAcct takes a company TOID into m_PK_Corp, and OnLoadYear and
' OnLoadPeriod read that company's fiscal years and months into vYear and vPeriod. OnMyTranProc
' then writes the define file and the period, item-type, item, account, opening-balance and
' voucher files, scoping every query with m_PK_Corp and fn_TBName. Most SQL is assembled by string
' concatenation at run time.
Imports CommLib
Imports CommLib.clsComm

Imports p8Form
Public Class frmEASOra
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client runs the loader queries and
    ''' receives the export queries.
    ''' </summary>
    Private mFormInfo As New clsForm '定义一个变量

    ''' <summary>
    ''' Column index into the first row of vDB, set by OnLoadCorp.
    ''' </summary>
    Private mDBPos As Integer
    Private mYearPos As Integer
    Private vPeriod As DataTable  '会计区间
    Private vYear As DataTable  '会计年度
    Private mAcctPos As Integer
    Private vAcct As DataTable  '账套

    Private vDB As DataTable  '数据库

    ' 录取的连接字符串～′
    Private m_sConn As String = ""
    ''' <summary>
    ''' Rows of TOID and TNAME from TSYSCOREENTERPRISE; OnLoadAcct reads the company key from it and
    ''' OnLoadYear reads the company name.
    ''' </summary>
    Private vCorp As DataTable  '公司
    Private mCorpPos As Integer
    ''' <summary>
    ''' Company TOID set by OnLoadAcct; every company-scoped query filters TCOMPANYOID on it as a
    ''' quoted literal.
    ''' </summary>
    Private m_PK_Corp As String
    '事件索引～′
    Const iControlIndex_DB = 0                  '帐套库～′
    Const iControlIndex_Corp = 1         ' 指定公司
    ''' <summary>
    ''' Chosen database name, or owner on Oracle; fn_TBName prefixes table names with it.
    ''' </summary>
    Private mDBName As String

    ''' <summary>
    ''' Progress object that OnMyTranProc steps after each export and polls through xStoped.
    ''' </summary>
    Private pAvi As clsProgress

    ''' <summary>
    ''' The base is called first with Nothing, then again once mFormInfo holds the database collect
    ''' type, Oracle as the only database type and the finance export flag.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ' 供子类可加载一个树状列表～′
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        MyBase.OnLoadTree(Nothing)
        ' Reads standard account names and codes through MyP8Client's current connection and
        ' passes the table to the base tree loader.
        mFormInfo.MyP8Client.CommandText = "select  fname ,fcode from b8.p_stdaccount"
        Dim vData2 As Object
        vData2 = mFormInfo.MyP8Client.GetDataTable
        MyBase.OnLoadTree(vData2)
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
    End Sub

#Region "装入帐套清单"
    ''' <summary>
    ''' Fills vDB with the databases (SQL Server) or owners (Oracle) that contain a
    ''' TSYSCOREENTERPRISE table. It exits quietly on an empty server name and shows a message when
    ''' nothing qualifies. Any runtime error jumps to ErrHandler, which shows the error text.
    ''' </summary>
    Private Sub OnLoadDB()
        On Error GoTo ErrHandler

        Dim Reader As System.Data.Common.DbDataReader
        Dim sConn, sSql As String
        Dim rst As DataTable
        sSql = ""
        sConn = ""
        rst = Nothing
        If Me.cobServer.Text = "" Then
            Exit Sub
        End If

        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            ' bolConWithServer chooses between the typed server name and the IP, instance and port
            ' fields. The same choice recurs in OnLoadCorp.
            If bolConWithServer Then
                sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                                                           , "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                                                           , "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            ' The system databases are excluded by name, compared in upper case.
            sSql = "select name from sysdatabases "
            sSql = sSql + " where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sSql = sSql + " order by name "

            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSql
            Reader = mFormInfo.MyP8Client.GetDataReader
            sSql = ""
            ' One probe per user database. For example, databases A and B give "select 'A' from
            ' A.dbo.sysobjects ... union all select 'B' from B.dbo.sysobjects ...", so only
            ' databases holding the table return their name.
            Do While Reader.Read
                If sSql <> "" Then
                    sSql = sSql & vbCrLf & " union all "
                End If
                sSql = sSql & "select '" & Reader(0) & "'"
                sSql = sSql & " from " & Reader(0) & ".dbo.sysobjects "
                sSql = sSql + " where upper(name) ='TSYSCOREENTERPRISE' and type ='U'"

            Loop
            If sSql <> "" Then
                sSql = sSql & " order by 1"
            End If
            ' The reader is closed before the same client runs the union query below.
            Reader.Close()
        ElseIf mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            If bolConWithServer Then
                sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                                                           , "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                                                           , "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            ' On Oracle a schema is an owner, so the owners of the table are listed from
            ' ALL_TABLES in one query.
            sSql = " select OWNER "
            sSql = sSql & " from ALL_TABLES"
            sSql = sSql + " where upper(TABLE_NAME) ='TSYSCOREENTERPRISE'"
            sSql = sSql + " order by OWNER "
        ElseIf mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then

        End If

        ' Reached with an empty query for DB2, or when SQL Server has no user databases.
        If sSql = "" Then
            ModPub.MsgBox("帐套数据库不存在!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql

        rst = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            ModPub.MsgBox("帐套数据库不存在!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        vDB = rst
        Exit Sub
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
#End Region

#Region "装入帐套"
    ''' <summary>
    ''' Selects a database and fills vCorp with its companies. m_sConn is built here against that
    ''' database and is later used by the readers in OnMyTranProc.
    ''' </summary>
    Private Sub OnLoadCorp(ByVal iDBPos As Integer)
        On Error GoTo ErrHandler

        Dim P8Cnn As New CommLib.P8Client(mFormInfo.eDataBaseType)
        Dim sSql As String
        Dim rst As DataTable

        mDBPos = iDBPos
        ' Reads column iDBPos of vDB's first row; an empty name stops the load.
        mDBName = vDB.Rows(0)(mDBPos)
        If mDBName = "" Then
            Exit Sub
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                                                       , mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType _
                                                       , mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' Joins the current client connection string and the database name with "||".
        m_GetTableConn = mFormInfo.MyP8Client.ConnectionString & "||" & mDBName

        ' 连接后，取～′
        sSql = "SELECT TOID,TNAME "
        sSql = sSql & " from " & fn_TBName("TSYSCOREENTERPRISE")
        sSql = sSql & " order by 1 "


        P8Cnn.CommandText = sSql
        rst = P8Cnn.GetDataTable
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            ModPub.MsgBox("该数据库公司信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        vCorp = rst
        Exit Sub
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
#End Region
    ''' <summary>
    ''' Returns the table name to put in SQL. For example, on Oracle with mDBName "GL",
    ''' "TGLRFACCOUNT k" gives "GL.TGLRFACCOUNT k". Callers pass the alias either inside the name or
    ''' as sAliasName; both end in the same text.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

#Region "装入年度"
    ''' <summary>
    ''' Sets m_PK_Corp from the first column of vCorp's first row and loads that company's
    ''' enterprise row into vAcct.
    ''' </summary>
    Public Sub OnLoadAcct()
        On Error GoTo ErrHandler
        Dim P8Cnn As New CommLib.P8Client(mFormInfo.eDataBaseType)
        Dim sSql As String
        Dim rst As DataTable


        ' 会计帐套（账套）～′
        mCorpPos = 0
        m_PK_Corp = vCorp.Rows(0)(mCorpPos)
        If m_PK_Corp = "" Then
            Exit Sub
        End If

        sSql = "SELECT TOID,TNAME "
        sSql = sSql & " from " & fn_TBName("TSYSCOREENTERPRISE")
        sSql = sSql & " Where TOID = '" & Me.m_PK_Corp & "'"
        sSql = sSql & " order by 1 "

        P8Cnn.CommandText = sSql
        rst = P8Cnn.GetDataTable
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        vAcct = rst
        Exit Sub
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Loads the distinct fiscal years of the company in m_PK_Corp into vYear, ordered ascending.
    ''' It also sets sCompanyName from row 1 of vCorp at column mCorpPos.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandler
        Dim P8Cnn As New CommLib.P8Client(mFormInfo.eDataBaseType)
        Dim sSql As String
        Dim rst As DataTable

        mAcctPos = mFormInfo.iBegYear '帐套
        Me.sCompanyName = vCorp.Rows(1)(mCorpPos)
        sSql = "SELECT distinct TFISCALYEAR "
        sSql = sSql & " from " & fn_TBName("TGLRFISCALTERM")
        sSql = sSql & " where TCOMPANYOID = '" & m_PK_Corp & "'"
        sSql = sSql & " order by 1"
        P8Cnn.CommandText = sSql
        rst = P8Cnn.GetDataTable
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        vYear = rst
        Exit Function
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region
#Region "装入期间"
    ''' <summary>
    ''' Loads month number, start date and end date of one fiscal year into vPeriod. The year comes
    ''' from vYear's first row at column mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        On Error GoTo ErrHandler
        Dim P8Cnn As New CommLib.P8Client(mFormInfo.eDataBaseType)
        Dim sSql As String
        Dim rst As DataTable

        mYearPos = mFormInfo.iBegYear
        sSql = "select TFISCALMONTH"
        sSql = sSql & ",TSTARTDATE"
        sSql = sSql & ",TENDDATE"
        sSql = sSql & " From " & fn_TBName("TGLRFISCALTERM")
        ' The year is inserted unquoted, as a number.
        sSql = sSql & " where TFISCALYEAR=" & vYear.Rows(0)(mYearPos)
        sSql = sSql & " and TCOMPANYOID = '" & m_PK_Corp & "'"
        sSql = sSql & " order by 1"
        P8Cnn.CommandText = sSql
        rst = P8Cnn.GetDataTable
        If IsNothing(rst) OrElse rst.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        vPeriod = rst
        Exit Function
ErrHandler:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#End Region
#Region "执行EXCEL的导入动作"
    ''' <summary>
    ''' Writes the export files in a fixed order and returns True only after all of them succeed.
    ''' Every Exit Function leaves the return value at its default, False, so a failed export or a
    ''' stop from the progress object ends the run with False.
    ''' </summary>
    Overrides Public Function OnMyTranProc() As Boolean
        Dim bRet As Boolean = False

        Dim arrList() As ArrayList = Nothing
        Dim iYear, iBegMon, iEndMon As Integer
        iYear = iCurYear
        iBegMon = iBegPeriod
        iEndMon = iEndPeriod
        '
        Dim sExportPath As String = sTmpExportPath
        Dim eDBType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        Dim arrExportInfo As ArrayList = mArrExportInfo
        Dim PCnn As P8Client
        Dim PCnn2 As P8Client


        Dim rst, rst2 As System.Data.Common.DbDataReader

        Dim sSql As String
        Dim sSql1 As String

        Dim sSql2 As String
        Dim sTmp As String = ""
        Dim iTmp As Integer
        Dim arrField As ArrayList = New ArrayList



        Dim sDateMin As String = ""
        Dim sDateMax As String = ""

        PCnn = New P8Client(mFormInfo.eDataBaseType)
        PCnn2 = New P8Client(mFormInfo.eDataBaseType)

        ' These bounds feed the TO_DATE range of the voucher query.
        sDateMin = clsComm.xFormat(vPeriod.Rows(1)(iBegPeriod), clsComm.iDataFormat.iDate, Nothing, 0)
        sDateMax = clsComm.xFormat(vPeriod.Rows(2)(iEndPeriod), clsComm.iDataFormat.iDate, Nothing, 0)

        ' sSql1 lists the item types used by any assist-book config line, ordered by TCODE. It is
        ' run three times, for the item file, the account columns and the voucher columns. Because
        ' the order is the same each time, item column n means the same type in every file.
        sSql1 = "select * "
        sSql1 = sSql1 & " from " & fn_TBName("TGLRACCTITEMTYPE")
        sSql1 = sSql1 & " where TCOMPANYOID = '" & Me.m_PK_Corp & "'"
        sSql1 = sSql1 & " and TOID IN ("
        sSql1 = sSql1 & " select TACCTITEMTYPEOID "
        sSql1 = sSql1 & " from " & fn_TBName("TGLRASTBOOKCFGLINE")
        sSql1 = sSql1 & " where TCOMPANYOID = '" & Me.m_PK_Corp & "'"
        sSql1 = sSql1 & ")"
        sSql1 = sSql1 & " Order by TCODE "
        Dim iField As Integer

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is the inclusive month span. For example, months 3 to 5 give 5 - 3 + 1
        ' = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, eDBType, arrExportInfo _
                            , iEndMon - iBegMon + 1, iYear, iBegMon, iEndMon, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        If arrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '期初
            sSql = "select TFISCALMONTH"
            sSql = sSql & ",TSTARTDATE"
            sSql = sSql & ",TENDDATE"
            sSql = sSql & " from " & fn_TBName("TGLRFISCALTERM")
            sSql = sSql & " where TFISCALYEAR = " & iYear
            sSql = sSql & " and TCOMPANYOID = '" & Me.m_PK_Corp & "'"

            ' Export queries run through mFormInfo.MyP8Client, while the column-building readers
            ' below use PCnn with m_sConn.
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()


            ' Lists every item type of the company, including types not used by any config line.
            sSql = "SELECT TCODE "
            sSql = sSql & ",TNAME"

            sSql = sSql & " from " & fn_TBName("TGLRACCTITEMTYPE")
            sSql = sSql & " where TCOMPANYOID = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " Order by 1 "
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

            ' Builds one select per used item type, each reading that type's own table named in
            ' TTABLENAME. The rows are joined with union all into type code, item code, name, ''
            ' and two 1 constants.
            PCnn.ConnectionString = m_sConn
            PCnn.CommandText = sSql1
            rst = PCnn.GetDataReader()
            sSql = ""
            iField = 0
            Do While rst.Read
                If sSql <> "" Then sSql = sSql & vbCrLf & " union all " & vbCrLf
                sSql = sSql & "select '" & xFormat(rst("TCODE"), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                ' Tables named tsysitem use CODE and NAME columns; all other item tables use TCODE
                ' and TNAME.
                If LCase(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0)) = "tsysitem" Then
                    sSql = sSql & ",CODE"
                    sSql = sSql & ",NAME"

                Else
                    sSql = sSql & ",TCODE"
                    sSql = sSql & ",TNAME"
                End If
                sSql = sSql & ",''"
                sSql = sSql & ",1"
                sSql = sSql & ",1"
                sSql = sSql & " from " & Me.fn_TBName(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0))
                sSql = sSql & " where TCOMPANYOID = '" & Me.m_PK_Corp & "'"
                If LCase(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0)) = "tsysitem" Then
                    sSql = sSql & " and not CODE IS NULL"
                Else
                    sSql = sSql & " and not TCODE IS NULL"
                End If
                ' iField counts the item types. It sets how many item-code columns the chart,
                ' balance and voucher queries carry, and it is passed with each of those exports.
                ' arrField keeps their TOIDs in this order, the balance's column of each type.
                iField = iField + 1
                arrField.Add(xFormat(rst("TOID"), clsComm.iDataFormat.iString, Nothing, 0))
            Loop
            rst.Close()
            ' Sorts by type code and then item code.
            sSql = sSql & " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

            ' Account file: code, name, type, direction and the number of item types in the
            ' account's assist-book config. After these come one column per used item type.
            sSql = "SELECT k.TCODE"
            sSql = sSql & ",k.TNAME"
            sSql = sSql & ",k.TTYPE"
            ' Maps a 0/1 direction to -1/+1. For example, 1 * 2 - 1 = 1 and 0 * 2 - 1 = -1.
            sSql = sSql & ",k.TDEBITORCREDIT *2 -1"
            sSql = sSql & ",(select count(*) "
            sSql = sSql & " from " & Me.fn_TBName("TGLRASTBOOKCFGLINE")
            sSql = sSql & " where THEADEROID = k.TASSISTBOOKCFGOID"
            sSql = sSql & ")"


            PCnn.ConnectionString = m_sConn
            PCnn.CommandText = sSql1
            rst = PCnn.GetDataReader()
            iTmp = 0
            Do While rst.Read
                iTmp = iTmp + 1
                ' Returns the type's code when the account's config has a line for that type;
                ' otherwise the result is NULL. Columns are named TCODE1 to TCODEn in sSql1 order.
                sSql = sSql & vbCrLf & ",("
                sSql = sSql & " select '" & xFormat(rst("TCODE"), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                sSql = sSql & " from " & Me.fn_TBName("TGLRASTBOOKCFGLINE")
                sSql = sSql & " where THEADEROID = k.TASSISTBOOKCFGOID"
                sSql = sSql & " and TACCTITEMTYPEOID = '" & xFormat(rst("TOID"), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                sSql = sSql & " )"
                sSql = sSql & " TCODE" & iTmp
            Loop
            rst.Close()
            sSql = sSql & " FROM " & Me.fn_TBName("TGLRFACCOUNT k")
            sSql = sSql & " where k.TCOMPANYOID = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " Order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iField, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

            '往来
            sSql = "select k.TCODE"
            ' Opening balances, first part: each account with NULL in all iField item columns,
            ' followed by the month-start amount and quantity.
            For iTmp = 1 To iField
                sSql = sSql & ",NULL TCODE" & iTmp
            Next
            sSql = sSql & ",b.TMONTHSTARTFCAMT"
            sSql = sSql & ",s.TMONTHSTARTQTY"

            sSql = sSql & " FROM " & fn_TBName("TGLRFACCOUNT k")
            sSql = sSql & ", " & fn_TBName("TGLRGENERALLEDGER b")
            sSql = sSql & ", " & fn_TBName("TGLRQUANTITYBOOK s")
            sSql = sSql & " WHERE k.TCOMPANYOID = '" & Me.m_PK_Corp & "'"
            ' The Oracle (+) outer joins keep accounts that have no ledger or quantity row; their
            ' amounts come back as NULL.
            sSql = sSql & " and k.TCOMPANYOID = b.TCOMPANYOID(+)"
            sSql = sSql & " and k.TOID = b.TFACCOUNTOID(+)"

            sSql = sSql & " and k.TCOMPANYOID = s.TCOMPANYOID(+)"
            sSql = sSql & " and k.TOID = s.TFACCOUNTOID(+)"

            ' The (+) on the year and month filters keeps them inside the outer join, so a missing
            ' month does not drop the account.
            sSql = sSql & " and b.TFISCALYEAR(+) = " & iYear
            sSql = sSql & " and b.TFISCALMONTH(+) = " & iBegMon
            sSql = sSql & " and s.TFISCALYEAR(+) = " & iYear
            sSql = sSql & " and s.TFISCALMONTH(+) = " & iBegMon

            ' Each assist-book config adds a union all part that reads its own balance table,
            ' given by TTABLENAME.
            sSql2 = "select * "
            sSql2 = sSql2 & " FROM " & fn_TBName("TGLRASSISTBOOKCFG k")
            sSql2 = sSql2 & " WHERE TCOMPANYOID = '" & Me.m_PK_Corp & "'"

            PCnn.ConnectionString = m_sConn
            PCnn.CommandText = sSql2
            rst = PCnn.GetDataReader()
            Do While rst.Read
                sSql = sSql & vbCrLf & " union all " & vbCrLf
                sSql = sSql & " select k.TCODE"
                ' The types of this config are ordered by TCODE, like arrField. Their positions
                ' therefore only rise, and the padding loop never has to move backward.
                sSql2 = "select t.*"
                sSql2 = sSql2 & " from " & fn_TBName("TGLRACCTITEMTYPE t")
                sSql2 = sSql2 & " ," & fn_TBName("TGLRASTBOOKCFGLINE l")
                sSql2 = sSql2 & " where t.TCOMPANYOID = '" & Me.m_PK_Corp & "'"
                sSql2 = sSql2 & " and t.TCOMPANYOID = l.TCOMPANYOID"
                sSql2 = sSql2 & " and t.TOID = l.TACCTITEMTYPEOID"
                sSql2 = sSql2 & " and l.THEADEROID ='" & rst("TOID") & "'"
                sSql2 = sSql2 & " Order by t.TCODE "
                ' A second client is needed because the outer reader on PCnn stays open while this
                ' one reads.
                PCnn2.ConnectionString = m_sConn
                PCnn2.CommandText = sSql2
                rst2 = PCnn2.GetDataReader()
                iTmp = 0
                Do While rst2.Read
                    ' A type this config lacks stays NULL, so each code lands in its type's
                    ' column, as TCODEn of the chart file (e.g. a config of the second type only
                    ' fills column 2).
                    Do While iTmp < arrField.IndexOf(xFormat(rst2("TOID"), clsComm.iDataFormat.iString, Nothing, 0))
                        iTmp = iTmp + 1
                        sSql = sSql & ",NULL"
                    Loop
                    iTmp = iTmp + 1
                    sSql = sSql & vbCrLf & ",("
                    If LCase(xFormat(rst2("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0)) = "tsysitem" Then
                        sSql = sSql & " select CODE"
                        sSql = sSql & " from " & Me.fn_TBName(xFormat(rst2("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0))
                        sSql = sSql & " where b." & xFormat(rst2("TFIELDNAME"), clsComm.iDataFormat.iString, Nothing, 0) & " = OID"
                    Else
                        sSql = sSql & " select TCODE"
                        sSql = sSql & " from " & Me.fn_TBName(xFormat(rst2("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0))
                        sSql = sSql & " where b." & xFormat(rst2("TFIELDNAME"), clsComm.iDataFormat.iString, Nothing, 0) & " = TOID"
                    End If
                    sSql = sSql & ")"
                Loop
                rst2.Close()
                ' Pads the columns after the config's last type, so every union part has iField
                ' item columns.
                Do While iTmp < iField
                    iTmp = iTmp + 1
                    sSql = sSql & ",NULL"
                Loop
                sSql = sSql & ",b.TMONTHSTARTFCAMT"
                sSql = sSql & ",b.TMONTHSTARTQTY"
                ' The config's table takes alias b, which the item subqueries above refer to
                ' through b.TFIELDNAME.
                sSql = sSql & vbCrLf & " FROM " & fn_TBName(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0), "b")
                sSql = sSql & " , " & fn_TBName("TGLRFACCOUNT k")
                sSql = sSql & " WHERE b.TCOMPANYOID = '" & Me.m_PK_Corp & "'"
                sSql = sSql & " and k.TOID = b.TFACCOUNTOID"
                sSql = sSql & " and b.TFISCALYEAR = " & iYear
                sSql = sSql & " and b.TFISCALMONTH = " & iBegMon
            Loop
            rst.Close()
            ' Sorts by account and then by each item column. For example, iField 3 gives "Order By
            ' 1,2,3,4".
            sSql = sSql & " Order By 1"
            For iTmp = 1 To iField
                sSql = sSql & "," & iTmp + 1
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iField, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

            ' 查凭证头～′
            sSql = "SELECT NULL"
            ' Voucher file: one row per voucher line and line-data row. It carries time, month,
            ' category description, voucher id, accessories and account code, then one item code
            ' per used type in sSql1 order.
            sSql = sSql & ",v.TCRTTIME"
            sSql = sSql & ",TO_CHAR(v.TCRTTIME,'MM')"
            sSql = sSql & ",t.TDESCRIPTION"
            sSql = sSql & ",v.TVOUCHERID"
            sSql = sSql & ",v.TACCESSORIES"
            sSql = sSql & ",k.TCODE"
            PCnn.ConnectionString = m_sConn
            PCnn.CommandText = sSql1
            rst = PCnn.GetDataReader()
            ' Each subquery looks up the item code in the type's table through the line data's
            ' field named in TFIELDNAME. It is NULL when the line data has no such value.
            Do While rst.Read
                sSql = sSql & vbCrLf & ",("
                If LCase(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0)) = "tsysitem" Then
                    sSql = sSql & " select CODE"
                    sSql = sSql & " from " & Me.fn_TBName(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0))
                    sSql = sSql & " where OID = f." & xFormat(rst("TFIELDNAME"), clsComm.iDataFormat.iString, Nothing, 0)
                Else
                    sSql = sSql & " select TCODE"
                    sSql = sSql & " from " & Me.fn_TBName(xFormat(rst("TTABLENAME"), clsComm.iDataFormat.iString, Nothing, 0))
                    sSql = sSql & " where TOID = f." & xFormat(rst("TFIELDNAME"), clsComm.iDataFormat.iString, Nothing, 0)
                End If
                sSql = sSql & ")"
            Loop
            rst.Close()

            sSql = sSql & "," & DBExpand.xSQL_IsNull(eDBType, "f.TREMARK", "b.TREMARK")
            ' Debit when TDEBITORCREDIT is 1 and credit when it is 0. Accounts without an assist
            ' config take the line amount; others take the amount of each line-data row, so a line
            ' split across items is not counted twice.
            sSql = sSql & ",case when b.TDEBITORCREDIT=1 then case when k.TASSISTBOOKCFGOID is null then b.TFCAMOUNT else f.TFCAMT end else 0 end "
            sSql = sSql & ",case when b.TDEBITORCREDIT=0 then case when k.TASSISTBOOKCFGOID is null then b.TFCAMOUNT else f.TFCAMT end else 0 end "
            ' Quantities come only from line data, so they are NULL for lines without it.
            sSql = sSql & ",case when b.TDEBITORCREDIT=1 then f.TQTY else 0 end "
            sSql = sSql & ",case when b.TDEBITORCREDIT=0 then f.TQTY else 0 end "
            sSql = sSql & ",o.TUSERNAME"
            sSql = sSql & " FROM " & fn_TBName("TGLRFVOUCHER v")
            sSql = sSql & "," & fn_TBName("TGLRFVCAT t")
            sSql = sSql & "," & fn_TBName("TGLRFVOUCHERLINE b")
            sSql = sSql & "," & fn_TBName("TGLRFACCOUNT k")
            sSql = sSql & "," & fn_TBName("TSYSCOREACCOUNT o")

            sSql = sSql & "," & fn_TBName("TGLRFVLINEDATA f")
            sSql = sSql & " WHERE v.TCOMPANYOID = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and v.TFVCATOID = t.TOID"
            sSql = sSql & " and v.TOPERATOROID = o.TOID"
            sSql = sSql & " and v.TOID = b.THEADEROID"
            sSql = sSql & " and b.TFACCOUNTOID = k.TOID"
            ' The outer join keeps voucher lines that have no line-data row.
            sSql = sSql & " and b.TOID = f.TVOUCHERLINEOID(+)"

            ' Filters on the voucher creation time, not on a fiscal period column.
            sSql = sSql & " And v.TCRTTIME between TO_DATE('" & sDateMin & "','YYYY-MM-DD')"
            sSql = sSql & " And TO_DATE('" & sDateMax & "','YYYY-MM-DD')"
            ' The ordering keeps each voucher's lines together in sequence, with the line-data
            ' rows of each line next to each other.
            sSql = sSql & " order by v.TOID"
            sSql = sSql & ",b.TSEQUENCENUM"
            sSql = sSql & ",f.TOID"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iField, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        bRet = True
        Return bRet
    End Function
#End Region

End Class
