' Finds a ledger system's databases, lists their account sets in a tree, and exports the checked
' ones to files through the shared export class. OnP8Search and OnAutoSearch pick a server and
' database type. OnLoadTree fills the tree from OnLoadDataFile, OnLoadAcct or OnLoadAcctMore, and
' each node keeps its source DataRow in Tag. Selecting a node builds m_sConn and mDBName and
' reloads years and periods. An export run starts in OnTranProc and walks checked leaves on a
' background worker through GetNode and iniTranPar. OnMyTranProc, the export override, calls the
' OnTran* steps in a fixed order; they share m_sConn, mDBName, m_DataBaseType, the period fields
' and the class-level counter i, and each builds SQL in Oracle, DBF or other syntax for
' xExport_ToFile.
Imports System.IO
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsComm.eDataFormat
Imports CommLib.clsExportTran
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.P8Client
Imports CommLib.clsFormExpand
Imports System.Data.Common
Imports SysProg
Imports SysProg.SysProgress
Imports p8Form.frmP8Form
Imports p8Form.clsForm
Imports p8Form

Public Class frmNG

#Region "定义变量"

    ''' <summary>
    ''' Settings object configured in OnP8Start and handed to the base form. Its MyP8Client is the
    ''' shared query runner: each query sets ConnectionString and CommandText on it right before
    ''' GetDataTable, and the next query overwrites both.
    ''' </summary>
    Private m_ClsForm As New clsForm

    Private m_vBegDate() As DateTime

    Private Const sSysTitle As String = ""

    ''' <summary>
    ''' Connection string of the account set that is selected or being exported. OnLoadTreeItem and
    ''' iniTranPar rebuild it from the node's Database column. OnLoadYear, NG_PZTypeID, NG_GZ,
    ''' fn_Check and OnTranFA_Cate read it directly.
    ''' </summary>
    Private m_sConn As String = "" ' SQLServer连接字符串
    ''' <summary>
    ''' Database or schema of the current account set, taken from column 2 of the node's DataRow.
    ''' fn_TBName puts it before table names only on Oracle. OnLoadAcct sets it to PUBDATA on Oracle
    ''' so that the unit and year lookup reads that schema.
    ''' </summary>
    Private mDBName As String = ""
    Private sCorp As String = "" '单位代码
    Private m_ORG As String = ""
    Private m_PK_Acct As String = ""

    Private vAcct As DataRow
    ''' <summary>
    ''' Chooses the SQL dialect for most query builders. OnP8Start and OnLoadTree copy it from
    ''' m_ClsForm.eDataBaseType. fn_TBName, OnLoadYear and the connection builders in OnLoadTreeItem
    ''' and iniTranPar read m_ClsForm.eDataBaseType itself, so the two values can differ between
    ''' OnAutoSearch and the next OnLoadTree.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    ''' <summary>
    ''' Progress display and background worker for one export run, created anew in OnTranProc. Each
    ''' OnTran* step calls AddStep once when it succeeds and returns early when Stoped is set.
    ''' </summary>
    Private TranPgr As AsyncHelper

    '错误数组
    Private m_dbArr() As ArrayList = Nothing
    '登陆信息
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String

    '数据范围
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer

    Private iExportInfo As ArrayList

    Private iMaxProjectCount As Integer = 4 '最大项目个数
    ''' <summary>
    ''' Class-level loop counter. OnTranGLBal, OnTranGLVoucher, OnTranICBal, OnTranICList,
    ''' OnTranWage and OnTranFA_Cate use it instead of a local. A helper that also used it inside
    ''' one of those loops would move the loop.
    ''' </summary>
    Private i As Integer
    Private s As String

    Private sBegPeriod As String
    Private TmpData As DataTable
    Private m_sDriver As String
    Private sql As String = ""

    Private iAcctCount As Integer = 0
    Private bOldVer As Boolean

    ''' <summary>
    ''' Per-period debit and credit expressions for the amount (_J) and quantity (_S) columns. The
    ''' per-period branch of OnTranGLBal rebuilds them for each period.
    ''' </summary>
    Dim strTemp As String
    Dim strTemp_D_J As String
    Dim strTemp_C_J As String
    Dim strTemp_D_S As String
    Dim strTemp_C_S As String

    ''' <summary>
    ''' Condition and value pairs filled by NG_GZ, for example "k.seq=3","d.item03", ending with a
    ''' single "0" default. OnTranWage turns them into a CASE or decode that picks each wage item's
    ''' value column.
    ''' </summary>
    Private vCase() As String
    ''' <summary>
    ''' Fixed-asset code segment lengths read from gd_jzbz and stored by OnTranFA_Cate as
    ''' concatenated digits; lengths 2, 2 and 3 give "223". OnTranFA_Card reads the same value, so
    ''' it sees whatever the category step last stored.
    ''' </summary>
    Private sLen As String
    Private vLen As ArrayList

    ''' <summary>
    ''' Level count and total code length, worked out alongside sLen in OnTranFA_Cate. For lengths
    ''' 2, 2 and 3 they are 3 and 7.
    ''' </summary>
    Private iMaxLevel As Integer
    Private iMaxLen As Integer

    Private Rec
#End Region

    ''' <summary>
    ''' Calls the base start with Nothing first. It then fills m_ClsForm with the collect type, the
    ''' supported database types, the export info groups and the file pattern for file-based
    ''' sources, and calls the base start again with the filled object. SQL Server stays the type
    ''' until OnAutoSearch sets another.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        Me.m_ClsForm.eCollectType = CommLib.clsComm.eCollectType.DataBase
        Me.m_ClsForm.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_AnyWhere, CommLib.DBExpand.eDataBaseType.eDB_DBaseIII}
        Me.m_ClsForm.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_FA, CommLib.clsComm.eExportInfo.iExportInfo_Inv, CommLib.clsComm.eExportInfo.iExportInfo_Wag}

        m_ClsForm.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = m_ClsForm.eDataBaseType
        m_ClsForm.DataUsePath = False
        m_ClsForm.DataFile = "user*.db"
        m_ClsForm.DataFileCaption = "新中大Anywhere数据文件(user*.db)"

        MyBase.OnP8Start(m_ClsForm)
    End Sub


#Region "OnSearch...数据搜索"
    ''' <summary>
    ''' Returns at most one search result: a Hashtable with sName (display text) and sPara
    ''' ("server|type", with the database type as its enum number), which OnAutoSearch later splits.
    ''' An empty list means there is no INI file, or its vendor matched none of the three names and
    ''' no PUBDATA ODBC entry exists. On an error the message is shown and the function ends with
    ''' Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrorHandler
        Dim DHSearchResult As New Hashtable '系统配置的数据库
        Dim iSearch As New ArrayList '要返回的查找结果
        Dim sName As String = "" ' 数据源名称
        Dim sPath As String ' 数据源所在路径

        Dim SysDB As String '数据库类型
        Dim Server As String '服务器名称或者IP
        Dim strPara As String '连接Server的信息

        ' The uninstall entry gives the install path. The trailing backslash and then the last
        ' folder are cut off, so the INI is looked up one level higher. For example, "C:\P\Bin\"
        ' becomes "C:\P\Bin", then "C:\P", giving "C:\P\HSDW\NG.INI".
        sPath = CommLib.clsComm.xGetUninstallPath("NGPower_ENV", "-f")
        If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1)
        ' A path with no backslash leaves sPath empty, so the lookup becomes "\HSDW\NG.INI" at the
        ' root of the current drive.
        If InStr(1, sPath, "\") = 0 Then
            sPath = ""
        Else
            ' InStr on the reversed string finds the last backslash, counted from the end. For
            ' "C:\P\Bin" (8 characters) the reversed position is 4, so Left keeps 8 − 4 = 4
            ' characters: "C:\P".
            sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If

        Dim FileLocation As String = sPath & "\HSDW\NG.INI"
        If System.IO.File.Exists(FileLocation) = True Then
            strPara = ""
            SysDB = UCase(CommLib.DBExpand.xReadProFile(FileLocation, _
                                            "Database", _
                                            "VENDOR"))
            Server = CommLib.DBExpand.xReadProFile(FileLocation, _
                                            "Database", _
                                            "Servername")
            ' The vendor value is upper-cased and tested by substring in a fixed order: MSSQL,
            ' then ORACLE, then SYC. A value containing more than one of these takes the first
            ' match. The ODBC registry test is the fallback and gives an AnyWhere source whose
            ' first part is PUBDATA.
            If InStr(1, SysDB, "MSSQL") > 0 Then
                strPara = Server & "|" & DBExpand.eDataBaseType.eDB_SQLServer
                sName = "SQL Server"
            ElseIf InStr(1, SysDB, "ORACLE") > 0 Then
                strPara = Server & "|" & DBExpand.eDataBaseType.eDB_Oracle
                sName = "Oracle"
            ElseIf InStr(1, SysDB, "SYC") > 0 Then
                strPara = Server & "|" & DBExpand.eDataBaseType.eDB_Sybase
                sName = "Sybase"

            ElseIf CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName", "") <> "" Then
                strPara = "PUBDATA|" & DBExpand.eDataBaseType.eDB_AnyWhere
                sName = "AnyWhere"
            End If
            ' sName stays empty when nothing matched, so no entry is added.
            If sName <> "" Then
                sName = "新中大 NG/SE@(" & sName & ")"
                DHSearchResult = New Hashtable
                DHSearchResult.Add("sName", sName)
                DHSearchResult.Add("sPara", strPara)
                iSearch.Add(DHSearchResult)
            End If
        End If
        Return iSearch
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, sSysTitle)
    End Function

    ''' <summary>
    ''' Splits the parameter made by OnP8Search into the source text and the numeric database type.
    ''' For AnyWhere the first part becomes the data file; for other types it goes into the server
    ''' name box. Returns False for an empty parameter or when splitting or converting fails. For
    ''' example, text without "|" makes vTmp(1) raise, and the handler leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHandler
        m_sDriver = ""
        OnAutoSearch = False

        If StartPara = "" Then Exit Function
        Dim vTmp = Split(StartPara, "|")
        m_ClsForm.eDataBaseType = CInt(vTmp(1))
        If CLng(vTmp(1)) = DBExpand.eDataBaseType.eDB_AnyWhere Then
            m_ClsForm.DataFile = CStr(vTmp(0))
        Else
            cobServer.Text = CStr(vTmp(0))
        End If
        Return True
ErrorHandler:

    End Function

    ''' <summary>
    ''' Builds the one-row account table for file-based sources. It uses the same eight columns as
    ''' OnLoadAcct and OnLoadAcctMore because OnLoadTree shows column 7 and later code reads column
    ''' 2 as the database.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vData As DataTable

        Dim FLData As New DataTable

        OnLoadDataFile = Nothing
        '新建账套数据表，用以显示树结构
        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        ' DBType is typed as the database enum, so later readers get the enum value back rather
        ' than text.
        vData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vData.Columns.Add("UID")
        vData.Columns.Add("PWD")
        vData.Columns.Add("DispName")

        Dim DtRow As DataRow, DtRow2 As DataRow

        ' An empty argument falls back to the data file stored in the form settings.
        If sFile = "" Then sFile = m_ClsForm.DataFile

        ' AnyWhere always yields one row, even when the file does not exist. Only ZtName differs:
        ' it holds the bare name when the file exists and the full text otherwise. DispName is the
        ' last four characters of the name without extension; "user0012.db" gives "0012".
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then '导出ANYWHERE数据库
            DtRow = vData.NewRow
            DtRow.Item("ZtBh") = "0001"

            If System.IO.File.Exists(sFile) Then
                DtRow.Item("ZtName") = xGetFileNameWOExt(sFile)
                DtRow.Item("ServerName") = sFile
                DtRow.Item("Database") = sFile
                DtRow.Item("DBType") = m_DataBaseType
                DtRow.Item("UID") = txtUID.Text
                DtRow.Item("PWD") = txtPWD.Text
                DtRow.Item("DispName") = Microsoft.VisualBasic.Right(xGetFileNameWOExt(sFile), 4)
                vData.Rows.Add(DtRow)
            Else
                DtRow.Item("ZtName") = sFile
                DtRow.Item("ServerName") = sFile
                DtRow.Item("Database") = sFile
                DtRow.Item("DBType") = m_DataBaseType
                DtRow.Item("UID") = txtUID.Text
                DtRow.Item("PWD") = txtPWD.Text
                DtRow.Item("DispName") = Microsoft.VisualBasic.Right(xGetFileNameWOExt(sFile), 4)
                vData.Rows.Add(DtRow)
            End If
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then '导出DBF数据库
            ' For DBF the path is a folder that must contain KM.DBF. Without that file the
            ' function ends with Nothing, which OnLoadTree treats as no accounts. Any other
            ' database type returns the empty table.
            If Not System.IO.File.Exists(sFile & "\KM.DBF") Then Exit Function

            DtRow2 = vData.NewRow
            DtRow2.Item("ZtBh") = "0001"
            DtRow2.Item("ZtName") = xGetFileNameWOExt(sFile)
            DtRow2.Item("ServerName") = xGetFileNameWOExt(sFile)
            DtRow2.Item("Database") = sFile
            DtRow2.Item("DBType") = m_DataBaseType
            DtRow2.Item("UID") = txtUID.Text
            DtRow2.Item("PWD") = txtPWD.Text
            DtRow2.Item("DispName") = Microsoft.VisualBasic.Right(xGetFileNameWOExt(sFile), 4)
            vData.Rows.Add(DtRow2)
        End If
        Return vData
    End Function

    ''' <summary>
    ''' Lists account databases on a server that uses the multi-database layout. On SQL Server it
    ''' lists every database named USER% that holds a user table Z_PZ01; on Oracle, every USER%
    ''' owner with a Z_PZ01 table. Each becomes a row whose Database and DispName are that name.
    ''' Other database types build no query.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrorHandler

        Dim FLData As New DataTable
        Dim vListData As New ArrayList
        Dim i As Integer

        '新建账套数据表，用以显示树结构
        Dim vData As New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vData.Columns.Add("UID")
        vData.Columns.Add("PWD")
        vData.Columns.Add("DispName")

        Dim sConnect As String = ""
        Dim TmpVData As DataTable = Nothing

        ' From here on the result is the empty table, so the early exits below and the error
        ' handler return an empty table rather than Nothing.
        OnLoadAcctMore = vData

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Or m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then

            If bolConWithServer Then
                sConnect = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                sConnect = xGetConntionString(ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            'find ng db
            sql = " Select name "
            sql &= " from sysdatabases "
            sql &= " Where upper(name)  like 'USER%'"
            sql &= " Order by name "

            '增加查询，确定主体必须存在，以区分NG系列与NG-5系列 Z_PZ01
            m_ClsForm.MyP8Client.ConnectionString = sConnect
            m_ClsForm.MyP8Client.CommandText = sql
            ' This first query reads the candidate database names from the master catalog. The
            ' second query, built below, checks each candidate for Z_PZ01.
            FLData = m_ClsForm.MyP8Client.GetDataTable

            sql = ""
            ' Builds one SELECT per candidate, joined with UNION ALL and sorted once at the end.
            ' For USER0012 the part is "select 'USER0012' n1 from [USER0012].dbo.sysobjects where
            ' upper(name)='Z_PZ01' and type='U'", which returns the name only when that table
            ' exists.
            For i = 0 To FLData.Rows.Count - 1
                If sql <> "" Then
                    sql &= vbCrLf & " union all "
                End If
                sql &= " select '" & xFormat(FLData.Rows.Item(i).Item(0), iDataFormat.iString, Nothing) & "' n1"
                sql &= " from [" & xFormat(FLData.Rows.Item(i).Item(0), iDataFormat.iString, Nothing) & "].dbo.sysobjects "
                sql &= " where upper(name) ='Z_PZ01' and type ='U'"
            Next

            If sql <> "" Then sql &= " order by 1"

            ' When there are no candidate databases at all, the message is shown and the empty
            ' table is returned.
            If sql = "" Then
                CommLib.ModPub.MsgBox("无新中大帐套！", MsgBoxStyle.Information, sSysTitle)
                Exit Function
            End If
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                '可以按单位汇总！
                If bolConWithServer Then
                    sConnect = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    sConnect = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If

                sql = " select distinct OWNER "
                sql &= " from SYS.ALL_TABLES"
                sql &= " where upper(TABLE_NAME) ='Z_PZ01'"
                sql &= " and OWNER like 'USER%'"
                sql &= " order by OWNER "
            End If
        End If

        If sConnect <> "" Then
            m_ClsForm.MyP8Client.ConnectionString = sConnect
            m_ClsForm.MyP8Client.CommandText = sql
            FLData = m_ClsForm.MyP8Client.GetDataTable
        Else
            ' With no connection string, which happens for a type that is neither SQL Server nor
            ' Oracle, control jumps to the handler. The handler shows the current error text and
            ' returns the empty table.
            GoTo ErrorHandler
        End If

        If FLData.Rows.Count > 0 Then
            For i = 0 To FLData.Rows.Count - 1
                Dim DtRow As DataRow
                DtRow = vData.NewRow
                ' ZtBh takes characters 5 and 6 of the database name; "USER0012" gives "00".
                DtRow.Item("ZtBh") = Mid(CStr(xFormat(FLData.Rows.Item(i).Item(0), iDataFormat.iString, Nothing)), 5, 2)

                DtRow.Item("ZtName") = FLData.Rows.Item(i).Item(0)
                DtRow.Item("ServerName") = cobServer.Text
                DtRow.Item("Database") = FLData.Rows.Item(i).Item(0)
                DtRow.Item("DBType") = m_DataBaseType
                DtRow.Item("UID") = txtUID.Text
                DtRow.Item("PWD") = txtPWD.Text
                DtRow.Item("DispName") = FLData.Rows.Item(i).Item(0)
                vData.Rows.Add(DtRow)
            Next
        Else
            CommLib.ModPub.MsgBox("无新中大帐套！", MsgBoxStyle.Information, sSysTitle)
        End If
        Return vData
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, sSysTitle)
    End Function

    ''' <summary>
    ''' 搜索所有新中大的账套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OnLoadAcct() As DataTable
        ' Reads the unit and year tables from PUBDATA and returns one row for each unit and year
        ' that has a non-empty unit code. ZtName and DispName are "code|name(year)", and Database
        ' is "USER"+code+year, the database or schema later opened for that account set. Returns
        ' Nothing when the server box is empty (AnyWhere, DBF, SQL Server), when nothing is found,
        ' or on error.
        On Error GoTo ErrorHandler
        Dim sSearchSerName As String ' 搜索到的的新中大服务器
        Dim sConnect As String ' 连接函数
        Dim sqlStr = ""
        Dim TmpVData As DataTable = Nothing
        Dim vData As New DataTable
        Dim i As Integer

        '新建账套数据表，用以显示树结构
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vData.Columns.Add("UID")
        vData.Columns.Add("PWD")
        vData.Columns.Add("DispName")

        OnLoadAcct = Nothing

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            If cobServer.Text = "" Then Exit Function
            sSearchSerName = cobServer.Text
            ' Only the text before the first comma in the server box is used as the AnyWhere file;
            ' "a.db,x" becomes "a.db".
            If InStr(1, sSearchSerName, ",") <> 0 Then sSearchSerName = Microsoft.VisualBasic.Left(sSearchSerName, InStr(1, sSearchSerName, ",") - 1)
            sConnect = xGetConntionString(ConfigData, m_DataBaseType, sSearchSerName, "", "", "", txtUID.Text, txtPWD.Text)

            m_DBName = ""
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then '导出DBF数据库
            If cobServer.Text = "" Then Exit Function
            sSearchSerName = cobServer.Text
            ' DBF connections use the folder alone, with every credential and server part empty.
            sConnect = xGetConntionString(ConfigData, m_DataBaseType, sSearchSerName, "", "", "", "", "", "", "", "")
            m_DBName = ""
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer Then
                    sConnect = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "PUBDATA", cobServer.Text, "", _
                                                        "", txtUID.Text, txtPWD.Text)
                Else
                    sConnect = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "PUBDATA", txtIP.Text, _
                                                          txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
                ' On Oracle, fn_TBName reaches the unit and year tables through the PUBDATA
                ' schema, so mDBName must be set before the query is built. The SQL Server branch
                ' connects to the PUBDATA database directly instead.
                mDBName = "PUBDATA"
            Else
                If cobServer.Text = "" Then Exit Function
                sSearchSerName = "PUBDATA"
                If bolConWithServer Then
                    sConnect = xGetConntionString(ConfigData, m_DataBaseType, "PUBDATA", cobServer.Text, "", _
                                                        "", txtUID.Text, txtPWD.Text)
                Else
                    sConnect = xGetConntionString(ConfigData, m_DataBaseType, "PUBDATA", txtIP.Text, _
                                                         txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If


                m_DBName = ""
            End If
        End If

        ' Result columns are 0 unit code, 1 display text, 2 unit name, 3 year and 4 database name.
        ' The loop below reads columns 0, 1 and 4 by position, so this order must stay. Oracle
        ' joins text with || and the other types with +.
        sqlStr = "SELECT u.dwdm"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sqlStr = sqlStr & ",u.dwdm || '|' || u.dwmc || '(' || y.year || ')'"
        Else
            sqlStr = sqlStr & ",u.dwdm + '|' + u.dwmc + '(' + y.year + ')'"
        End If
        sqlStr = sqlStr & ",u.dwmc"
        sqlStr = sqlStr & ",y.year"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sqlStr = sqlStr & ",'USER'||u.dwdm||y.year"
        Else
            sqlStr = sqlStr & ",'USER'+u.dwdm+y.year"
        End If
        sqlStr = sqlStr & " FROM" & " " & fn_TBName("unit") & " u"
        sqlStr = sqlStr & "," & fn_TBName("year") & " y"
        sqlStr = sqlStr & " where u.dwdm=y.dwdm"
        sqlStr = sqlStr & " ORDER BY u.dwdm,y.dwdm,y.year"

        m_ClsForm.MyP8Client.ConnectionString = sConnect
        m_ClsForm.MyP8Client.CommandText = sqlStr
        TmpData = m_ClsForm.MyP8Client.GetDataTable

        If TmpData.Rows.Count > 0 Then
            For i = 0 To TmpData.Rows.Count - 1
                ' Rows with an empty unit code are skipped rather than added.
                If xFormat(TmpData.Rows.Item(i).Item(0), iDataFormat.iString, Nothing) <> "" Then
                    Dim DtRow As DataRow
                    DtRow = vData.NewRow
                    DtRow.Item("ZtBh") = xFormat(TmpData.Rows.Item(i).Item(0), iDataFormat.iString, Nothing)
                    DtRow.Item("ZtName") = xFormat(TmpData.Rows.Item(i).Item(1), iDataFormat.iString, Nothing)
                    DtRow.Item("ServerName") = cobServer.Text
                    DtRow.Item("Database") = xFormat(TmpData.Rows.Item(i).Item(4), iDataFormat.iString, Nothing)
                    DtRow.Item("DBType") = m_DataBaseType
                    DtRow.Item("UID") = txtUID.Text
                    DtRow.Item("PWD") = txtPWD.Text
                    DtRow.Item("DispName") = xFormat(TmpData.Rows.Item(i).Item(1), iDataFormat.iString, Nothing)
                    vData.Rows.Add(DtRow)
                End If
            Next
            Return vData
        Else
            CommLib.ModPub.MsgBox("没有搜索到新中大财务软件的帐套信息!", MsgBoxStyle.Information, sSysTitle)
            Exit Function
        End If
        Exit Function
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, sSysTitle)
        Exit Function

    End Function

    ''' <summary>
    ''' Finds the account set's years from voucher dates in the twelve monthly tables z_pz01 to
    ''' z_pz12; UNION drops repeated years. The range is then handed to the base OnLoadYear: the
    ''' first row goes to endYear and the last row to beginYear. The base is reset with 0, 0 first,
    ''' and gets 0, 0 again when no year is found.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim endYear As Integer
        Dim beginYear As Integer
        Dim i As Integer
        MyBase.OnLoadYear(0, 0)
        OnLoadYear = False
        ' The handler is set after the base reset, so an error raised there is not caught by this
        ' method.
        On Error GoTo ErrorHandler
        sql = ""
        For i = 1 To 12
            If i > 1 Then sql &= " union "
            sql &= " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(i, "00"))
        Next

        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = sql
        Dim currData As DataTable = m_ClsForm.MyP8Client.GetDataTable()

        If IsNothing(currData) OrElse currData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, sSysTitle)
        ElseIf IsDBNull(currData.Rows(0).Item(0)) Then
            sql = ""
            For i = 1 To 12
                If i = 1 Then
                    sql = "select distinct "
                Else
                    sql = sql + " UNION "
                    sql = sql + " select distinct "
                End If
                sql = sql + CommLib.DBExpand.xSQL_SubString(m_ClsForm.eDataBaseType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
                sql = sql + " from " & fn_TBName("z_jzbz")
            Next i
            ' The fallback result is sorted ascending, so endYear gets the smallest year and
            ' beginYear the largest, in the argument order passed to the base.
            sql = sql + " order by 1"

            m_ClsForm.MyP8Client.ConnectionString = m_sConn
            m_ClsForm.MyP8Client.CommandText = sql
            currData = m_ClsForm.MyP8Client.GetDataTable
            If Not (currData Is Nothing OrElse currData.Rows.Count = 0) Then
                endYear = xFormat(currData.Rows(0).Item(0), iDataFormat.iInteger, Nothing)
                beginYear = xFormat(currData.Rows(currData.Rows.Count - 1).Item(0), iDataFormat.iInteger, Nothing)
            End If
        Else
            endYear = xFormat(currData.Rows(0).Item(0), iDataFormat.iInteger, Nothing)
            beginYear = xFormat(currData.Rows(currData.Rows.Count - 1).Item(0), iDataFormat.iInteger, Nothing)
        End If

        MyBase.OnLoadYear(endYear, beginYear)

        Exit Function
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, sSysTitle)
        Exit Function
    End Function


    ''' <summary>
    ''' Always offers periods 1 to 12, whatever arrPeriod holds, after resetting the base list with
    ''' Nothing. It records CurYear from the form's begin year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim p As New ArrayList
        Dim i As Integer
        CurYear = m_ClsForm.iBegYear
        For i = 1 To 12
            p.Add(i)
        Next

        MyBase.OnLoadPeriod(p)
    End Function

    ''' <summary>
    ''' Clears the tree, syncs m_DataBaseType with the form settings, and adds one root node per
    ''' account row. The node text comes from column 7 (DispName), and the DataRow goes into Tag for
    ''' OnLoadTreeItem and iniTranPar. For AnyWhere and DBF, vData is the file path. For server
    ''' types, m_eLoadType picks single-server or multi-database listing; any other value leaves the
    ''' tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrorHandler
        m_DataBaseType = m_ClsForm.eDataBaseType
        TVItems.Nodes.Clear()

        Dim vTmp As DataTable = Nothing
        Dim i As Integer

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Or m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
            vTmp = OnLoadDataFile(vData)
        Else '如果数据库是SQL server,Oracle or Sybase
            If m_eLoadType = eLoadType.Acct Then
                vTmp = OnLoadAcct()
            ElseIf m_eLoadType = eLoadType.AcctMore Then
                vTmp = OnLoadAcctMore()
            End If
        End If
        If vTmp Is Nothing Then Exit Sub
        For i = 0 To vTmp.Rows.Count - 1
            Dim Nodes As TreeNode
            Nodes = TVItems.Nodes.Add(vTmp.Rows(i).Item(7))
            Nodes.Tag = vTmp.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, sSysTitle)
    End Sub

    ''' <summary>
    ''' Only nodes whose Tag is a DataRow react. The connection must be rebuilt before OnLoadYear
    ''' and OnLoadPeriod, because they query the newly chosen account set through m_sConn.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Column 2 is Database, for example "USER0012" from OnLoadAcctMore or "USER"+code+year
            ' from OnLoadAcct.
            mDBName = vAcct.Item(2) ' Database
            txtCustName.Text = e.Text

            If bolConWithServer = True Then m_sConn = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, cobServer.Text, "", _
                                                             "", txtUID.Text, txtPWD.Text) _
           Else m_sConn = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, txtIP.Text, _
                                                      txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)


            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Qualifies a table name with the account schema on Oracle only, and adds an alias when one is
    ''' given. With mDBName "USER0012", fn_TBName("km","k") gives "USER0012.km k" on Oracle and "km
    ''' k" elsewhere.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If m_ClsForm.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Walks the tree depth first and exports every checked leaf whose Tag is a DataRow, with one
    ''' iniTranPar call each. A checked node that has children is descended into, not exported. The
    ''' result is True only when a leaf at this level was exported; the results of nested calls are
    ''' ignored.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            '递归查找
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                Call iniTranPar(vNode)
                GetNode = True
            Else
                Call GetNode(vNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account set for export. It takes the database from the node's row and keeps the
    ''' text after "|" as the company name ("001|Name(Y)" gives "Name(Y)"). It then rebuilds m_sConn
    ''' and points the shared client at it, so the client already holds this account set's
    ''' connection when the base OnTranBatch runs.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2) ' Database

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then m_sConn = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, cobServer.Text, "", _
                                                              "", txtUID.Text, txtPWD.Text) _
           Else m_sConn = xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, txtIP.Text, _
                                                 txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

#Region "OnTran...数据处理"

    ''' <summary>
    ''' Returns without starting when the input checks fail. Otherwise it disables the export
    ''' controls, creates a fresh progress worker with WorkProc and CompleteProc attached, shares it
    ''' through m_ClsForm.TranPgr, and starts it. The outcome arrives later through CompleteProc.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function

        MyBase.EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iDB)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))
        m_ClsForm.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs the whole tree walk on the worker. Any exception becomes the message in e.Result for
    ''' CompleteProc. The progress window is disposed in Finally whether or not the walk failed.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Call GetNode(TVItems)
        Catch exp As Exception
            e.Result = exp.Message
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub

    ''' <summary>
    ''' Re-enables the controls first. It then shows a failure message if WorkProc left one in
    ''' e.Result; otherwise it reports the batch as finished through OnTranBatchOK.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, sSysTitle)
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' True when the given file type is among the export file types chosen for this run. The enum
    ''' value is converted with Val before the lookup.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps a column in the null-substitution expression for the current database type, with "0"
    ''' as the default, so sums and differences treat missing values as zero. A second column name
    ''' can serve as the fallback, as in N2Z("x.j","p.j").
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Export entry for one account set. It copies the year, the period range and the export path
    ''' from the base form, then writes the define file with the period count (periods 3 to 5 give
    ''' 3). Next it runs the steps of each selected group. OnExportOK runs and True is returned only
    ''' when no gated step failed; a failure leaves False and skips OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing '清错误数组
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        TranPgr.SetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_ClsForm.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                              CurYear, BegPeriod, EndPeriod) Then Exit Function

        TranPgr.AddStep()
        ' Order matters: OnTranProject sets iMaxProjectCount before the account, balance and
        ' voucher exports read it. A step that returns False ends the export there, except
        ' OnTranWage, which also returns False when the wage tables cannot be read.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(eExportFileType.iExportWage) Then OnTranWage()
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(eExportFileType.iExportFA_Cate) AndAlso Not OnTranFA_Cate() Then Exit Function
            If CheckExportFile(eExportFileType.iExportFA_Card) AndAlso Not OnTranFA_Card() Then Exit Function
            If CheckExportFile(eExportFileType.iExportFA_Depreciation) AndAlso Not OnTranFA_Depreciation() Then Exit Function
        End If

        Call mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Builds an SQL expression that yields +1 or −1 per account. yefx '1' gives 1 and '2' gives
    ''' −1. Any other yefx follows the first character of kmdm: '1' or '4' gives 1, anything else
    ''' −1. With alias "k", kmdm "2202" and no yefx, the result is −1. Balance columns are
    ''' multiplied by it.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If sAlias <> "" Then sAlias &= "."
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            Return xSQL_Case(m_DataBaseType, sAlias & "yefx='1'", "1", _
                                    sAlias & "yefx='2'", "-1", _
                                    xSQL_Case(m_DataBaseType, xSQL_SubString(m_DataBaseType, sAlias & "kmdm", 1, 1) & "= '1'", "1", xSQL_SubString(m_DataBaseType, sAlias & "kmdm", 1, 1) & "= '4'", "1", "-1"))
        End If
    End Function

    ''' <summary>
    ''' Reads the selected voucher type scheme from pzlx through a late-bound ADO recordset on
    ''' m_sConn, opened static and read-only with a client-side cursor. Values 1 to 4 map to
    ''' NG_PZType labels, and 5 is handled in OnTranGLVoucher.
    ''' </summary>
    Private Function NG_PZTypeID() As Long
        On Error GoTo Err1
        Dim sSQL As String
        Dim rs As Object

        rs = CreateObject("ADODB.Recordset")

        rs.CursorLocation = 3       '客户端游标

        sSQL = "Select type "
        sSQL = sSQL & " From " & fn_TBName("pzlx")
        sSQL = sSQL & " Where selected = 1"

        rs.Open(sSQL, m_sConn, 3, 1)

        If Not rs.EOF Then NG_PZTypeID = xFormat(rs("type"), iDataFormat.iInteger, 0)                                       '类型

        rs.Close()

Err1:
        ' This line is reached both after a normal read and through the error jump. So an error,
        ' no row, or a value of 0 or less all give 1, and callers always get a positive number.
        If NG_PZTypeID <= 0 Then NG_PZTypeID = 1
    End Function

    ''' <summary>
    ''' Collects the sequence numbers of ordinary wage items from gz_kx (id below 81 and a non-empty
    ''' name) and turns them into vCase pairs for OnTranWage. Returns False when the query fails,
    ''' which makes OnTranWage export nothing.
    ''' </summary>
    Private Function NG_GZ() As Boolean
        On Error GoTo Err1
        Dim strSQL0 As String
        Dim rs As Object
        Dim Row As Long

        '取普通工资
        rs = CreateObject("ADODB.Recordset")
        NG_GZ = False

        strSQL0 = "select distinct seq "
        strSQL0 = strSQL0 & " from " & fn_TBName("gz_kx")
        strSQL0 = strSQL0 & " where id < 81"
        strSQL0 = strSQL0 & " and not mc is null"
        strSQL0 = strSQL0 & " and mc <> ''"
        strSQL0 = strSQL0 & " order by seq"

        ' DBF queries are upper-cased whole, string literals included.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSQL0 = UCase(strSQL0)   '大写

        rs.Open(strSQL0, m_sConn, 3, 1)     'adOpenStatic, adLockOptimistic

        ' vCase grows by two per row and keeps one extra slot at the end. For seq 3 and 7, Row 1
        ' resizes it to 0..2 and Row 2 to 0..4, giving
        ' "k.seq=3","d.item03","k.seq=7","d.item07","0". With no rows vCase holds just "0".
        ReDim vCase(0)
        Row = 0
        If Not rs.EOF Then
            Do While Not rs.EOF
                Row = Row + 1
                ReDim Preserve vCase(Row * 2)
                vCase(Row * 2 - 2) = "k.seq=" & xFormat(rs(0), iDataFormat.iInteger, Nothing)
                vCase(Row * 2 - 1) = "d.item" & Format(rs(0), "00")
                rs.MoveNext()
            Loop
        End If
        vCase(Row * 2) = "0"

        rs.Close()

        Return True
Err1:
        Return False
    End Function

    ''' <summary>
    ''' Builds the SQL expression for the voucher type label from scheme number iPZTypeID and the
    ''' voucher's p.pzlx. AnyWhere and DBF get short ASCII codes, Oracle gets a decode, and the
    ''' other types a CASE. Scheme 1 is a constant label; schemes 2 to 4 map pzlx values and give a
    ''' default for the rest. Any other number returns an empty string.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Long) As String
        NG_PZType = ""
        Select Case iPZTypeID
            Case 1 '脚种
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    NG_PZType = " 'JZ' "
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                    NG_PZType = " 'JZ' "
                Else
                    NG_PZType = " '记账' "
                End If
            Case 2 '收付
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'SK'"
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'FK'"
                    NG_PZType = NG_PZType & " else 'ZZ'"
                    NG_PZType = NG_PZType & " end "
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                    NG_PZType = " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    NG_PZType = " decode(p.pzlx,'1','收款','2','付款','转帐')"
                Else
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '收款'"
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '付款'"
                    NG_PZType = NG_PZType & " else '转帐'"
                    NG_PZType = NG_PZType & " end "
                End If
            Case 3 '收付现
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'XS' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'XF' "
                    NG_PZType = NG_PZType & " when p.pzlx='3' then 'YS' "
                    NG_PZType = NG_PZType & " when p.pzlx='4' then 'YF' "
                    NG_PZType = NG_PZType & " else 'ZZ' "
                    NG_PZType = NG_PZType & " end"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                    NG_PZType = " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    NG_PZType = " decode(p.pzlx,'1','现收','2','现付','3','银收','4','银付','转帐')"
                Else
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '现收' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '现付' "
                    NG_PZType = NG_PZType & " when p.pzlx='3' then '银收' "
                    NG_PZType = NG_PZType & " when p.pzlx='4' then '银付' "
                    NG_PZType = NG_PZType & " else '转帐' "
                    NG_PZType = NG_PZType & " end"
                End If
            Case 4 '现转
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'XJ' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'YH' "
                    NG_PZType = NG_PZType & " else 'ZZ' "
                    NG_PZType = NG_PZType & " end "
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                    NG_PZType = " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    NG_PZType = " decode(p.pzlx,'1','现金','2','银行','转帐')"
                Else
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '现金' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '银行' "
                    NG_PZType = NG_PZType & " else '转帐' "
                    NG_PZType = NG_PZType & " end "
                End If
        End Select
    End Function

    ''' <summary>
    ''' Delegates to the export class with monthly periods, twelve per year, for CurYear. Returns
    ''' False when that export fails or the run has been stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSql As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, m_ClsForm.MyP8Client) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Exports the auxiliary type rows C, D, E and P. In the non-AnyWhere branch, each SELECT
    ''' DISTINCT of constants over its source table yields one row when the table has rows and none
    ''' when it is empty, so only types with data appear.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        OnTranProjectType = False
        strSql = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            strSql = strSql & " SELECT distinct 'C','Customer'"
            strSql = strSql & " from " & fn_TBName("dwtx")
            strSql = strSql & " union all"
            strSql = strSql & " SELECT distinct 'D','Department'"
            strSql = strSql & " from " & fn_TBName("z_bmry")
            strSql = strSql & " union all"
            strSql = strSql & " SELECT distinct 'E','Employee'"
            strSql = strSql & " from " & fn_TBName("z_gr")
            strSql = strSql & " union all"
            strSql = strSql & " SELECT distinct 'P','Project'"
        Else
            strSql = strSql & " SELECT distinct 'C','往来核算'"
            strSql = strSql & " from " & fn_TBName("dwtx")
            strSql = strSql & " union all"
            strSql = strSql & " SELECT distinct 'D','部门核算'"
            strSql = strSql & " from " & fn_TBName("z_bmry")
            strSql = strSql & " union all"
            strSql = strSql & " SELECT distinct 'E','人员核算'"
            strSql = strSql & " from " & fn_TBName("z_gr")
            strSql = strSql & " union all"
            strSql = strSql & " SELECT distinct 'P','项目核算'"
            strSql = strSql & " from " & fn_TBName("z_items")
        End If
        strSql = strSql & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, m_ClsForm.MyP8Client, strSql, TranPgr) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""
        ' iMaxProjectCount, set just below, also starts at 4 where it is declared. OnTranGLBal
        ' builds its blank columns and sort from it, and OnTranAccount and OnTranGLVoucher
        ' pass it to xExport_ToFile, so all three get 4 even when this step is skipped.
        OnTranProject = False
        '按客商、部门、人员、项目核算汇总
        iMaxProjectCount = 4

        ' Combines four sources in one UNION ALL. Each row is a type letter, a code, a name, an
        ' empty column and two 1s, sorted by type and then code. Customer codes join region and
        ' unit code; dqh "01" with dwdm "005" gives "01005", the same form OnTranGLBal and
        ' OnTranGLVoucher produce.
        strSql = ""
        strSql = strSql & " SELECT 'C'"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            strSql = strSql & ",dqh || dwdm"
        Else
            strSql = strSql & ",dqh + dwdm"
        End If
        strSql = strSql & ",dwmc"
        strSql = strSql & ",''"
        strSql = strSql & ",1"
        strSql = strSql & ",1"
        strSql = strSql & " from " & fn_TBName("dwtx")
        strSql = strSql & " union all"
        strSql = strSql & " SELECT 'D'"
        strSql = strSql & ",dm"
        strSql = strSql & ",xm"
        strSql = strSql & ",''"
        strSql = strSql & ",1"
        strSql = strSql & ",1"
        strSql = strSql & " from " & fn_TBName("z_bmry")
        strSql = strSql & " union all"
        strSql = strSql & " SELECT 'E'"
        strSql = strSql & ",dm"
        strSql = strSql & ",xm"
        strSql = strSql & ",''"
        strSql = strSql & ",1"
        strSql = strSql & ",1"
        strSql = strSql & " from " & fn_TBName("z_gr")
        strSql = strSql & " union all"
        strSql = strSql & " SELECT 'P'"
        strSql = strSql & ",dm"
        strSql = strSql & ",mc"
        strSql = strSql & ",''"
        strSql = strSql & ",1"
        strSql = strSql & ",1"
        strSql = strSql & " from " & fn_TBName("z_items")

        strSql = strSql & " order  by 1,2"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports one row per account from km. The left join to z_projkm is grouped so that project
    ''' links do not repeat the account. Columns are code, name, first code character, balance sign
    ''' from NG_DC, count of auxiliary types, then four flag columns for C, E, D and P.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        OnTranAccount = False
        strSql = "SELECT k.kmdm"
        strSql = strSql & ",k.kmmc"
        strSql = strSql & "," & xSQL_SubString(m_DataBaseType, "k.kmdm", 1, 1)
        strSql = strSql & "," & NG_DC("k")
        ' On Oracle the count is one for customer or employee kind (kmxz 3, 5 or 6), plus one when
        ' bm is set, plus one when any project link exists. For example, kmxz '3' with bm 1 and a
        ' linked project counts 3.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            strSql = strSql & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            strSql = strSql & "+decode(k.bm,null,0,0,0,1)"
            strSql = strSql & "+decode(max(p.dm),null,0,1)"

            strSql = strSql & ",decode(k.kmxz,'3','C','5','C','')"
            strSql = strSql & ",decode(k.kmxz,'6','E','')"
            strSql = strSql & ",decode(k.bm,null,'',0,'','D')"
            strSql = strSql & ",decode(max(p.dm),null,'','P')"
        Else
            ' Outside Oracle, the customer test also counts an account that has rows in z_proj,
            ' and employee kind is added as a separate term. For kmxz '3', bm 0 and no project
            ' link, the sum is 1+0+0+0 = 1.
            strSql = strSql & "," & xSQL_Case(m_DataBaseType, "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0")
            strSql = strSql & "+" & xSQL_Case(m_DataBaseType, "k.kmxz='6'", "1", "0")
            strSql = strSql & "+" & xSQL_Case(m_DataBaseType, "k.bm<>0", "1", "0")
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
                strSql = strSql & " where p.kmdm=k.kmdm)"
            Else
                strSql = strSql & "+(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p") & " where p.kmdm=k.kmdm) is null then 0 else 1 end)"
            End If

            ' The flag columns repeat the same tests and give the letter when the test holds. The
            ' P flag is a subquery over z_projkm that returns 'P' when a link exists.
            strSql = strSql & "," & xSQL_Case(m_DataBaseType, "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'")
            strSql = strSql & "," & xSQL_Case(m_DataBaseType, "k.kmxz='6'", "'E'")
            strSql = strSql & "," & xSQL_Case(m_DataBaseType, "k.bm<>0", "'D'")
            strSql = strSql & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)"
        End If

        strSql = strSql & " From " & fn_TBName("km", "k")
        strSql = strSql & " left join "
        strSql = strSql & fn_TBName("z_projkm", "p")
        strSql = strSql & " on k.kmdm=p.kmdm "
        strSql = strSql & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"
        strSql = strSql & " Order by k.kmdm"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, m_ClsForm.MyP8Client, strSql, TranPgr, , iMaxProjectCount) Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports general ledger balances in one of two layouts, chosen by OnIsZZGLBal. One layout has
    ''' per-period rows for every period from BegPeriod to EndPeriod. The other has a single opening
    ''' balance at BegPeriod, broken down by customer, employee, department and project. Returns
    ''' False as soon as an export call fails or the run is stopped.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim strSql, sDebit, sCredit As String

        strSql = ""

        OnTranGLBal = False


        If CommLib.clsFormExpand.OnIsZZGLBal(m_ClsForm) Then

            ' Builds one query and one export call per period. The sixth argument is i >
            ' BegPeriod, so only the first period's call passes False.
            For i = BegPeriod To EndPeriod

                strSql = "SELECT k.kmdm "
                strSql = strSql & "," & i
                strTemp_D_J = ""
                strTemp_C_J = ""

                sDebit = ""
                sCredit = ""

                ' The opening balance of period i adds the movements of months 1 to i−1 to the
                ' year-start figures. For i = 3, sDebit is " + jfe01 - dfe01 + jfe02 - dfe02",
                ' with each column wrapped by N2Z. For i = 1 it stays empty.
                For j As Integer = 1 To i - 1
                    sDebit = sDebit & " + " & N2Z("h.jfe" & Format(j, "00")) & " - " & N2Z("h.dfe" & Format(j, "00"))
                    sCredit = sCredit & " + " & N2Z("s.ssl" & Format(j, "00")) & " - " & N2Z("s.fsl" & Format(j, "00"))

                Next j

                strTemp_D_J = N2Z("h.jfe" & Format(i, "00"))
                strTemp_C_J = N2Z("h.dfe" & Format(i, "00"))
                strTemp_D_S = N2Z("s.ssl" & Format(i, "00"))
                strTemp_C_S = N2Z("s.fsl" & Format(i, "00"))

                ' Opening amount = (ncye × (+1 when jhd is '1', else −1)) + jlje − dlje + earlier
                ' months, all times the account sign. Opening quantity has the same shape, with
                ' ncjcsl signed by s.sf and the ssl/fsl months, but without the account sign.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    '期初
                    strSql = strSql & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + "
                    strSql = strSql & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sDebit & ") *" & NG_DC("k")
                    '数量
                    strSql = strSql & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + "
                    strSql = strSql & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sCredit & ")"
                Else
                    '期初
                    strSql = strSql & ",(" & N2Z("h.ncye") & " * " & xSQL_Case(m_DataBaseType, "h.jhd='1'", "1", "-1") & " + "
                    strSql = strSql & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sDebit & ") *" & NG_DC("k")
                    '数量
                    strSql = strSql & ",(" & N2Z("s.ncjcsl") & " * " & xSQL_Case(m_DataBaseType, "s.sf=1", "1", "-1") & " + "
                    strSql = strSql & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sCredit & ")"
                End If

                strSql = strSql & "," & strTemp_D_J
                strSql = strSql & "," & strTemp_C_J
                strSql = strSql & "," & strTemp_D_S
                strSql = strSql & "," & strTemp_C_S
                strSql = strSql & " from "
                ' hz rows are required (inner join), while slhz quantity totals are optional. An
                ' account without a slhz row still exports, and N2Z turns its missing quantities
                ' into 0.
                strSql = strSql & " (" & fn_TBName("km", "k")
                strSql = strSql & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"

                strSql = strSql & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"
                strSql = strSql & vbCrLf & " Order By 1"

                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
                 m_ClsForm.MyP8Client, strSql, TranPgr, i > BegPeriod) Then
                    Exit Function
                End If
                If TranPgr.Stoped Then Exit Function
            Next
        Else
            '期间 期初、期未
            sDebit = ""
            sCredit = ""
            ' Adds the movements of months 1 to BegPeriod−1 to the year-start figures. With
            ' BegPeriod 1 both strings stay empty, and the opening equals the year-start values.
            For i = 1 To BegPeriod - 1
                sDebit = sDebit & " + " & N2Z("h.jfe" & Format(i, "00")) & " - " & N2Z("h.dfe" & Format(i, "00"))
                sCredit = sCredit & " + " & N2Z("s.ssl" & Format(i, "00")) & " - " & N2Z("s.fsl" & Format(i, "00"))
            Next

            ' The first part holds account-level opening balances, with every auxiliary column
            ' blank.
            strSql = "SELECT k.kmdm"
            ' The four detail parts below always emit exactly four auxiliary columns. The
            ' union therefore only lines up when iMaxProjectCount is 4, which it is from its
            ' declaration and OnTranProject.
            For i = 1 To iMaxProjectCount
                strSql = strSql & ",''"
            Next

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                '期初
                strSql = strSql & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + "
                strSql = strSql & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sDebit & ") *" & NG_DC("k")
                '数量
                strSql = strSql & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + "
                strSql = strSql & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sCredit & ")"

            Else
                '期初
                strSql = strSql & ",(" & N2Z("h.ncye") & " * " & xSQL_Case(m_DataBaseType, "h.jhd='1'", "1", "-1") & " + "
                strSql = strSql & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sDebit & ") *" & NG_DC("k")
                '数量
                strSql = strSql & ",(" & N2Z("s.ncjcsl") & " * " & xSQL_Case(m_DataBaseType, "s.sf=1", "1", "-1") & " + "
                strSql = strSql & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sCredit & ")"

            End If

            strSql = strSql & " from "
            strSql = strSql & " (" & fn_TBName("km", "k")
            strSql = strSql & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
            strSql = strSql & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

            '内容
            strSql = strSql & vbCrLf & " union all" & vbCrLf
            '带供应商内容明细
            strSql = strSql & " SELECT k.kmdm"

            ' Customer detail for kmxz 3 or 5 accounts. It sums z_dwwl lines before BegPeriod per
            ' account, customer and bmry, putting the customer code in the first auxiliary column
            ' and bmry in the third.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & ",d.dqh||d.dwdm"
            Else
                strSql = strSql & ",d.dqh+d.dwdm"
            End If
            strSql = strSql & ",''"
            strSql = strSql & ",d.bmry"
            strSql = strSql & ",''"

            ' The amount is debit minus credit, both null-substituted, times the account sign.
            strSql = strSql & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

            'NG-Open 不能有数量操作，删除此数据影响不大，性能提高 

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & ",0"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                ' Quantity counts +sl for a line with no debit and −sl otherwise: a credit line of
                ' 5 gives +5, and a debit line of 5 gives −5. DBF skips the sum and writes 0.
                strSql = strSql & ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                strSql = strSql & ",sum(" & xSQL_Case(m_DataBaseType, "d.j is null", "1", " -1") & " * d.sl)"
            End If
            strSql = strSql & " from " & fn_TBName("z_dwwl", "d")
            strSql = strSql & "," & fn_TBName("km", "k")
            strSql = strSql & " where (k.kmxz='3' or k.kmxz='5')"
            strSql = strSql & " and d.mon < " & BegPeriod
            strSql = strSql & " and k.kmdm=d.kmdm"
            strSql = strSql & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

            '职工
            strSql = strSql & vbCrLf & " union all" & vbCrLf
            ' Employee detail for kmxz 6 accounts, from z_grwl lines before BegPeriod. The
            ' employee code goes in the second auxiliary column and that employee's bmry from z_gr
            ' in the third.
            strSql = strSql & " SELECT k.kmdm"

            strSql = strSql & ",''"
            strSql = strSql & ",d.xm"
            strSql = strSql & ",e.bmry"
            strSql = strSql & ",''"

            strSql = strSql & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & ",0"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                strSql = strSql & ",sum(" & xSQL_Case(m_DataBaseType, "d.j is null", "1", " -1") & " * d.sl)"
            End If

            strSql = strSql & " from " & fn_TBName("z_grwl", "d")
            strSql = strSql & "," & fn_TBName("km", "k")
            strSql = strSql & "," & fn_TBName("z_gr", "e")
            strSql = strSql & " where k.kmxz='6'"
            strSql = strSql & " and d.mon < " & BegPeriod
            strSql = strSql & " and k.kmdm=d.kmdm"
            strSql = strSql & " and d.xm=e.dm"
            strSql = strSql & " group by k.kmdm,d.xm,e.bmry"

            '部门
            strSql = strSql & vbCrLf & " union all" & vbCrLf
            ' Department part from bmhz, for accounts flagged bm=1 that are neither customer nor
            ' employee kind; the department code goes in the third auxiliary column. It uses
            ' yearly totals rather than voucher lines, so its opening is rebuilt below from the d
            ' columns.
            strSql = strSql & " SELECT d.kmdm"
            strSql = strSql & ",''"
            strSql = strSql & ",''"
            strSql = strSql & ",d.dm"
            strSql = strSql & ",''"
            '期间 期初、期未
            sDebit = ""
            ' Rebuilt here because the earlier sDebit and sCredit name h and s columns, which this
            ' part does not have.
            sCredit = ""
            For i = 1 To BegPeriod - 1
                sDebit = sDebit & " + " & N2Z("d.jfe" & Format(i, "00")) & " - " & N2Z("d.dfe" & Format(i, "00"))
                sCredit = sCredit & " + " & N2Z("d.ssl" & Format(i, "00")) & " - " & N2Z("d.fsl" & Format(i, "00"))
            Next
            ' Uses the same formula as the account part, except that the quantity sign comes from
            ' k.sf in km instead of slhz.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                '期初
                strSql = strSql & ",(" & N2Z("d.ncye") & " * decode(d.jhd,'1',1,-1) + "
                strSql = strSql & N2Z("d.jlje") & " - " & N2Z("d.dlje") & sDebit & ") *" & NG_DC("k")
                '数量
                strSql = strSql & ",(" & N2Z("d.ncjcsl") & " * decode(k.sf,1,1,-1)  + "
                strSql = strSql & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sCredit & ")"

            Else
                '期初
                strSql = strSql & ",(" & N2Z("d.ncye") & " * " & xSQL_Case(m_DataBaseType, "d.jhd='1'", "1", "-1") & " + "
                strSql = strSql & N2Z("d.jlje") & " - " & N2Z("d.dlje") & sDebit & ") *" & NG_DC("k")
                '数量
                strSql = strSql & ",(" & N2Z("d.ncjcsl") & " * " & xSQL_Case(m_DataBaseType, "k.sf=1", "1", "-1") & " + "

                strSql = strSql & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sCredit & ")"

            End If

            strSql = strSql & " from " & fn_TBName("bmhz", "d")
            strSql = strSql & "," & fn_TBName("km", "k")
            strSql = strSql & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
            strSql = strSql & " and k.bm=1"
            strSql = strSql & " and k.kmdm=d.kmdm"

            '项目
            strSql = strSql & vbCrLf & " union all" & vbCrLf
            ' Project part from z_proj, for accounts that are not customer or employee kind and
            ' are not department-flagged (bm not 1, or NULL). The project code goes in the fourth
            ' auxiliary column. Only lines dated before the first day of month BegPeriod in
            ' CurYear are counted.
            strSql = strSql & " SELECT k.kmdm"
            strSql = strSql & ",''"
            strSql = strSql & ",''"
            strSql = strSql & ",''"
            strSql = strSql & ",d.dm"

            strSql = strSql & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & ",sum(decode(d.j,null,1,-1) * d.sl)"
            Else
                strSql = strSql & ",sum(" & xSQL_Case(m_DataBaseType, "d.j is null", "1", " -1") & " * d.sl)"
            End If
            strSql = strSql & " from " & fn_TBName("z_proj", "d")
            strSql = strSql & "," & fn_TBName("km", "k")
            strSql = strSql & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
            strSql = strSql & " and (k.bm<>1 or k.bm is null)"

            ' The cut-off date is written per dialect: TO_DATE on Oracle, CDate on DBF, and the
            ' text from xOnGetBegDate elsewhere. Oracle and DBF format DateSerial(CurYear,
            ' BegPeriod, 1) as yyyy-MM-dd.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurYear, BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & " and d.pzrq < CDate('" & Format(DateSerial(CurYear, BegPeriod, 1), "yyyy-MM-dd") & "')"

            Else
                strSql = strSql & " and d.pzrq < '" & xOnGetBegDate(CurYear, BegPeriod, 1) & "'"
            End If

            strSql = strSql & " and k.kmdm=d.kmdm"
            strSql = strSql & " group by k.kmdm,d.dm"

            ' Sorts by account code and then by each auxiliary column. With iMaxProjectCount 4 the
            ' clause becomes "Order By 1,2,3,4,5".
            strSql = strSql & vbCrLf & " Order By 1"

            For i = 1 To iMaxProjectCount
                strSql = strSql & "," & i + 1
            Next
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, _
             m_ClsForm.MyP8Client, strSql, TranPgr, , iMaxProjectCount) Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
        End If


        TranPgr.AddStep()

        OnTranGLBal = True
    End Function


    ''' <summary>
    ''' Exports voucher lines for every period in one UNION ALL query over the monthly tables. Item
    ''' detail from z_pzxm is joined on the same voucher number, type, id2 and month. Column
    ''' positions are 1 NULL, 2 date, 3 period, 4 type label, 5 voucher number, then attachments,
    ''' account, customer, lxr, bmry, project, summary, debit, credit, debit and credit quantity,
    ''' zdy, p.id as 18 and x.id as 19.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        Dim ii As Long
        OnTranGLVoucher = False

        ii = NG_PZTypeID()
        strSql = ""
        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then strSql = strSql & vbCrLf & " UNION ALL " & vbCrLf
            strSql = strSql & " Select NULL"
            strSql = strSql & ",p.pzrq"  '1
            strSql = strSql & "," & i  '2
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & ",''"
            Else
                ' For schemes other than 5, the type label comes from NG_PZType, whose CASE reads
                ' p.pzlx. Scheme 5 reads the custom name mc from pzlxzdy: through the outer-joined
                ' t on Oracle and through a subquery elsewhere. DBF always gets an empty label.
                If ii <> 5 Then '非脚种、记账
                    strSql = strSql & "," & NG_PZType(ii)
                ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    strSql = strSql & ",t.mc"
                Else
                    'NG账-GL5系列  记账-记账
                    strSql = strSql & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"
                End If
            End If
            strSql = strSql & " ,p.pzh"
            strSql = strSql & " ,p.fj"
            strSql = strSql & " ,p.kmdm"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & " ,p.dqh || p.dwdm"
            Else
                strSql = strSql & " ,p.dqh + p.dwdm"
            End If

            strSql = strSql & " ,p.lxr"
            strSql = strSql & " ,p.bmry"
            If m_DataBaseType <> DBExpand.eDataBaseType.eDB_DBaseIII Then
                ' Project prefers the voucher's own p.proj and falls back to the detail row.
                ' Amounts work the other way round, preferring the detail row's x.j and x.d over
                ' p.j and p.d.
                strSql = strSql & " ," & N2Z("p.proj", "x.proj")
            Else
                strSql = strSql & " ,p.proj"
            End If

            strSql = strSql & " ,p.zy"
            If m_DataBaseType <> DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & " ," & N2Z("x.j", "p.j")
                strSql = strSql & " ," & N2Z("x.d", "p.d")
                ' Quantity lands on the side that holds an amount: 0 when that side is NULL,
                ' otherwise p.sl. A debit line with quantity 5 gives 5 and 0.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    strSql = strSql & " ,decode(p.j,null,0,p.sl)"
                    strSql = strSql & " ,decode(p.d,null,0,p.sl)"
                Else
                    strSql = strSql & " ," & xSQL_Case(m_DataBaseType, "p.j is null", "0", "p.sl")
                    strSql = strSql & " ," & xSQL_Case(m_DataBaseType, "p.d is null", "0", "p.sl")
                End If
            Else
                strSql = strSql & " ,p.j"
                strSql = strSql & " ,p.d"
                strSql = strSql & " ," & xSQL_Case(m_DataBaseType, "p.j is null", "0", "p.sl")
                strSql = strSql & " ," & xSQL_Case(m_DataBaseType, "p.d is null", "0", "p.sl")
            End If
            strSql = strSql & " ,p.zdy"
            strSql = strSql & " ,p.id"
            If m_DataBaseType <> DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & " ,x.id"
            Else
                strSql = strSql & " ,0"
            End If

            strSql = strSql & " From " & fn_TBName("z_pz" & Format(i, "00"), "p")

            If m_DataBaseType <> DBExpand.eDataBaseType.eDB_DBaseIII Then
                ' Oracle uses (+) outer joins in WHERE, which keep every z_pz row just like the
                ' LEFT JOIN used elsewhere. The month test on x sits inside the join, so vouchers
                ' without detail are not dropped. DBF reads z_pz alone.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    strSql = strSql & "," & fn_TBName("z_pzxm", "x")
                    strSql = strSql & "," & fn_TBName("pzlxzdy", "t")
                    strSql = strSql & " where p.pzh=x.pzh(+)"
                    strSql = strSql & " and p.pzlx=x.pzlx(+)"
                    strSql = strSql & " and p.id2=x.id2(+)"
                    strSql = strSql & " and x.mon(+)=" & i
                    strSql = strSql & " and p.pzlx=t.dm(+)"
                Else
                    strSql = strSql & " left join " & fn_TBName("z_pzxm", "x")
                    strSql = strSql & " on p.pzh=x.pzh"
                    strSql = strSql & " and p.pzlx=x.pzlx"
                    strSql = strSql & " and p.id2=x.id2"
                    strSql = strSql & " and x.mon=" & i
                End If
            End If
        Next i

        ' Ordinals count from the leading NULL: sort by date, type label and voucher number, then
        ' p.id and x.id descending. Adding or removing a column above shifts these positions.
        strSql = strSql & " order by 2,4,5,18 desc,19 desc"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, _
         m_ClsForm.MyP8Client, strSql, TranPgr, , iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranGLVoucher = True
    End Function

#End Region

#Region "控制表数据转换"

    ''' <summary>
    ''' Exports inventory categories from kc_chlb, each with code, name, an empty column and two 1s,
    ''' sorted by code.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim strSql As String = ""
        OnTranICCate = False

        strSql = "SELECT dm"
        strSql = strSql & ",mc"
        strSql = strSql & ",''"
        strSql = strSql & ",1"
        strSql = strSql & ",1"
        strSql = strSql & " From " & fn_TBName("kc_chlb")
        strSql = strSql & " Order by dm"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql) '字段名大写

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate2, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICCate = True
    End Function

    ''' <summary>
    ''' Exports the same kc_chlb rows as OnTranICCate, with code and name only, for the type file.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim strSql As String = ""
        OnTranICType = False

        strSql = "SELECT dm"
        strSql = strSql & ",mc"
        strSql = strSql & " From " & fn_TBName("kc_chlb")
        strSql = strSql & " Order by dm"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICType, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICType = True
    End Function

    ''' <summary>
    ''' Exports items from kc_dm with ckdm '00' and islb 0, sorted by code. chlb fills both the
    ''' category and classification columns, and maximum and minimum stock are 0. ffid is remapped:
    ''' 1→1, 2→3, 4→2, 5→4, 7→6, anything else 2.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim strSql As String = ""
        OnTranICItem = False

        strSql = "SELECT dm"
        strSql = strSql & ",mc"
        strSql = strSql & ",chlb" '类别编号
        strSql = strSql & ",chlb" '分类编号
        strSql = strSql & ",gg" '规格
        strSql = strSql & ",dw" '单位
        strSql = strSql & ",dj_j" '单价
        strSql = strSql & ",0"  '最高库存
        strSql = strSql & ",0"  '最低库存
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            strSql = strSql & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
        Else
            strSql = strSql & "," & xSQL_Case(m_DataBaseType, "ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2")
        End If

        strSql = strSql & " FROM " & fn_TBName("kc_dm")
        strSql = strSql & " where ckdm='00'"
        strSql = strSql & " and islb=0 "
        strSql = strSql & " Order by dm "

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports warehouses from kc_ck, leaving out code '00'.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim strSql As String = ""
        OnTranICStock = False

        strSql = "SELECT dm"
        strSql = strSql & ",mc"
        strSql = strSql & " FROM" & " " & fn_TBName("kc_ck")
        strSql = strSql & " Where dm<>'00' "
        strSql = strSql & " Order by dm"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports business types from two tables in one list. kc_ly codes get the prefix '01' and flag
    ''' 0; kc_yt codes get '02' and flag 1, so dm "03" from kc_yt becomes "0203". OnTranICList
    ''' builds the same prefixed codes from lydm and ytdm, so its bills point at these rows.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim strSql As String = ""
        OnTranICBussType = False

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            strSql = "Select '01' || dm"
        Else
            strSql = "Select '01' + dm"
        End If
        strSql = strSql & ",mc"
        strSql = strSql & ",0"
        strSql = strSql & " from " & fn_TBName("kc_ly")
        strSql = strSql & " union all"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            strSql = strSql & " Select '02' || dm"
        Else
            strSql = strSql & " Select '02' + dm"
        End If
        strSql = strSql & ",mc"
        strSql = strSql & ",1"
        strSql = strSql & " from " & fn_TBName("kc_yt")
        strSql = strSql & " order by 1"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' Exports inventory balances per item and period from kc_dm (ckdm '00', islb 0). There is one
    ''' SELECT per period, joined with UNION ALL and sorted by period, then item. Monthly columns
    ''' use unpadded suffixes such as ssl3 and jje3, unlike the two-digit suffixes of the ledger
    ''' tables.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim strSql As String = ""
        Dim ncsljs, ncsljf, ncsldf As String
        Dim ncyesjs, ncyesjf, ncyesdf As String
        Dim ncyeje_js, ncyeje_jf, ncyeje_df As String
        Dim j As Integer

        OnTranICBal = False
        For i = BegPeriod To EndPeriod

            If i > BegPeriod Then strSql = strSql & vbCrLf & " union all " & vbCrLf

            ' The opening for period i is the year-start figure plus earlier months. For i = 3 the
            ' quantity is (ncjcsl+sljsl−fljsl+ssl1−fsl1+ssl2−fsl2), with each column wrapped by
            ' N2Z. Amounts and _j amounts follow the same shape.
            ncsljs = N2Z("ncjcsl") & "+" & N2Z("sljsl") & "-" & N2Z("fljsl")
            ncyesjs = N2Z("ncye") & "+" & N2Z("jje") & "-" & N2Z("dje")
            ncyeje_js = N2Z("ncye_j") & "+" & N2Z("jje_j") & "-" & N2Z("dje_j")

            For j = 1 To i - 1
                ncsljs = ncsljs & "+" & N2Z("ssl" & j) & "-" & N2Z("fsl" & j)
                ncyesjs = ncyesjs & "+" & N2Z("jje" & j) & "-" & N2Z("dje" & j)
                ncyeje_js = ncyeje_js & "+" & N2Z("jje_j" & j) & "-" & N2Z("dje_j" & j)

            Next j

            ncsljs = "(" & ncsljs & ")"   '期初数量
            ncyesjs = "(" & ncyesjs & ")"
            ncyeje_js = "(" & ncyeje_js & ")"

            ncsljf = "0"
            ncyesjf = "0"
            ncyeje_jf = "0"
            ncsldf = "0"
            ncyesdf = "0"
            ncyeje_df = "0"
            For j = 1 To i
                ncsljf = ncsljf & "+" & N2Z("ssl" & j)
                ncsldf = ncsldf & "+" & N2Z("fsl" & j)
                ncyesjf = ncyesjf & "+" & N2Z("jje" & j)
                ncyesdf = ncyesdf & "+" & N2Z("dje" & j)
                ncyeje_jf = ncyeje_jf & "+" & N2Z("jje" & j) & "-" & N2Z("jje_j" & j)
                ncyeje_df = ncyeje_df & "+" & N2Z("dje" & j) & "-" & N2Z("dje_j" & j)
            Next j

            ncsljf = "(" & ncsljf & ")"
            ncyesjf = "(" & ncyesjf & ")"
            ncyeje_jf = "(" & ncyeje_jf & ")"
            ncsldf = "(" & ncsldf & ")"
            ncyesdf = "(" & ncyesdf & ")"
            ncyeje_df = "(" & ncyeje_df & ")"

            ' Row layout: period, item, opening quantity and amount, four zeros, this period's in
            ' quantity and amount, out quantity and amount, closing quantity and amount, then six
            ' columns filled only for ffid 1.
            strSql = strSql & "SELECT " & i
            strSql = strSql & ",dm"
            strSql = strSql & vbCrLf & "," & ncsljs
            strSql = strSql & vbCrLf & "," & ncyesjs

            strSql = strSql & ",0"
            strSql = strSql & ",0"
            strSql = strSql & ",0"
            strSql = strSql & ",0"
            strSql = strSql & vbCrLf & ",ssl" & i
            strSql = strSql & ",jje" & i
            strSql = strSql & ",fsl" & i
            strSql = strSql & ",dje" & i

            ' Closing equals opening plus this period's in minus its out.
            strSql = strSql & vbCrLf & "," & ncsljs & "+" & N2Z("ssl" & i) & "-" & N2Z("fsl" & i)
            strSql = strSql & vbCrLf & "," & ncyesjs & "+" & N2Z("jje" & i) & "-" & N2Z("dje" & i)

            ' For ffid 1, the extra columns hold differences between the plain and _j amounts:
            ' opening, then two zeros, then period in, period out and closing. Every other item
            ' gets 0. Oracle writes the test as a decode, the other types as a CASE on ffid<>1.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & vbCrLf & ",decode(ffid,1," & ncyesjs & "-" & ncyeje_js & ",0)"
                strSql = strSql & ",0"
                strSql = strSql & ",0"
                strSql = strSql & vbCrLf & ",decode(ffid,1," & N2Z("jje" & i) & "-" & N2Z("jje_j" & i) & ",0)"
                strSql = strSql & vbCrLf & ",decode(ffid,1," & N2Z("dje" & i) & "-" & N2Z("dje_j" & i) & ",0)"

                strSql = strSql & vbCrLf & ",decode(ffid,1," & ncyesjs & "-" & ncyeje_js & "+" & ncyeje_jf & "-" & ncyeje_df & ",0)"

            Else
                strSql = strSql & vbCrLf & "," & xSQL_Case(m_DataBaseType, "ffid<>1", "0", ncyesjs & "-" & ncyeje_js)
                strSql = strSql & ",0"
                strSql = strSql & ",0"
                strSql = strSql & vbCrLf & "," & xSQL_Case(m_DataBaseType, "ffid<>1", "0", N2Z("jje" & i) & "-" & N2Z("jje_j" & i))
                strSql = strSql & vbCrLf & "," & xSQL_Case(m_DataBaseType, "ffid<>1", "0", N2Z("dje" & i) & "-" & N2Z("dje_j" & i))
                strSql = strSql & vbCrLf & "," & xSQL_Case(m_DataBaseType, "ffid<>1", "0", ncyesjs & "-" & ncyeje_js & "+" & ncyeje_jf & "-" & ncyeje_df)
            End If

            strSql = strSql & vbCrLf & " FROM " & fn_TBName("kc_dm")
            strSql = strSql & " WHERE ckdm='00' "
            strSql = strSql & " and islb=0"
        Next

        strSql = strSql & " ORDER BY 1,2"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBal, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICBal = True
    End Function

    ''' <summary>
    ''' Exports inventory bill lines for each period. The bill head kc_dj is joined to that month's
    ''' detail kc_mxNN on pzlx and pzh, and the customer name comes from dwtx when one matches.
    ''' Sorted by month, bill number, bill type and line key.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim strSql As String = ""

        OnTranICList = False

        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then strSql = strSql & vbCrLf & " union all " & vbCrLf

            ' Line key = period × 1000000 − id + 1, so period 3 with id 25 gives 2999976.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & "SELECT " & i & " * 1000000 - TO_NUMBER(b.id) + 1"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & "SELECT " & i & " * 1000000 - CLng(b.id) + 1"
            Else
                strSql = strSql & "SELECT " & i & " * 1000000 - Convert(int,b.id) + 1"
            End If
            '单据类型，1、收货 2、发货、出库、退货 3、其它入出库
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                ' Bill type is '01'+lydm when pzlx is '1', and '02'+ytdm otherwise, matching the
                ' codes from OnTranICBussType.
                strSql = strSql & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
            Else
                strSql = strSql & "," & xSQL_Case(m_DataBaseType, "m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm")
            End If
            strSql = strSql & ",m.ckpzh"
            strSql = strSql & ",m.pzrq"
            strSql = strSql & ",m.ckdm"
            strSql = strSql & ",'' "
            strSql = strSql & ",c.dwmc"
            strSql = strSql & ",b.dm"
            strSql = strSql & ",b.dj"
            strSql = strSql & ",b.sl"
            strSql = strSql & ",b.je"
            strSql = strSql & ",b.dj_j"
            strSql = strSql & ",b.je_j"
            strSql = strSql & ",m.note"
            strSql = strSql & ",m.jzy"
            strSql = strSql & ",m.smon"

            ' DBF filters the month in WHERE and does not test jzbz. The other types put the month
            ' test in the join conditions and keep only bills with jzbz 1.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & " FROM (" & fn_TBName("kc_dj") & " m"
                strSql = strSql & "  inner join " & fn_TBName("kc_mx" & Format(i, "00")) & " b"
                strSql = strSql & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
                strSql = strSql & ") left join " & fn_TBName("dwtx") & " c"
                strSql = strSql & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                strSql = strSql & " where m.smon = '" & Format(i, "00") & "'"
            Else
                strSql = strSql & " FROM" & " " & fn_TBName("kc_dj") & " m"
                strSql = strSql & " inner join " & fn_TBName("kc_mx" & Format(i, "00")) & " b"
                strSql = strSql & " on m.pzlx = b.pzlx and m.pzh = b.pzh "
                strSql = strSql & " and m.smon = '" & Format(i, "00") & "'"
                strSql = strSql & " left join " & fn_TBName("dwtx") & " c"
                strSql = strSql & " on m.dqh = c.dqh and m.dwdm = c.dwdm"

                strSql = strSql & " and m.smon = '" & Format(i, "00") & "'"
                strSql = strSql & " where m.jzbz=1 "
            End If
        Next i

        strSql = strSql & " Order By 16,3,2,1 "

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranICList = True
    End Function

#End Region

    ''' <summary>
    ''' Exports one row per employee, wage item and month between BegPeriod and EndPeriod, with the
    ''' item's value picked from d.itemNN by the item's seq. Returns False without exporting when
    ''' NG_GZ fails.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim strSql As String = ""

        OnTranWage = False


        If NG_GZ() Then

            strSql = "select d.mon" '年月
            strSql = strSql & ",d.numb" '员工代码
            strSql = strSql & ",d.name" '人员姓名
            strSql = strSql & ",c.classname" '部门名称
            strSql = strSql & ",1"
            strSql = strSql & ",k.mc" '项目名称
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & ",decode(k.seq"
                ' On Oracle, vCase is rebuilt as decode(k.seq, 3, d.item03, 7, d.item07, 0), where
                ' the last two characters of each value give the seq number. With five entries
                ' UBound is 4, so the loop runs for pairs 0 and 1.
                For i = 0 To CInt(UBound(vCase) / 2) - 1
                    strSql &= "," & Val(Microsoft.VisualBasic.Right(vCase(i * 2 + 1), 2)) & "," & vCase(i * 2 + 1)
                Next
                strSql &= ",0)" '项目值
            Else
                ' The other types pass the whole array to xSQL_Case as condition and value pairs,
                ' followed by the "0" default.
                strSql = strSql & "," & xSQL_Case(m_DataBaseType, vCase)
            End If
            strSql = strSql & " from " & fn_TBName("gz_data", "d")
            strSql = strSql & " ," & fn_TBName("gz_class", "c")
            strSql = strSql & " ," & fn_TBName("gz_kx", "k")              '项目顺序定义表
            ' d.mon is compared to the numeric k.mon only after a per-dialect conversion to a
            ' number.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & " where TO_NUMBER(d.mon)=k.mon"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                strSql = strSql & " where CLng(d.mon)=k.mon"
            Else
                strSql = strSql & " where convert(int,d.mon)=k.mon"
            End If
            strSql = strSql & " and d.classdm=c.classdm"
            strSql = strSql & " and k.id < 81"
            strSql = strSql & " and not k.mc is null"
            ' Months are compared as two-digit text; periods 3 to 5 give '03' and '05'.
            strSql = strSql & " and d.mon between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

            strSql = strSql & " order by 1,2,3,4,5,k.seq"

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)   '大写

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportWage, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
            If TranPgr.Stoped Then Exit Function

            TranPgr.AddStep()

            OnTranWage = True
        End If



    End Function

    ''' <summary>
    ''' Exports fixed-asset categories from gd_kp rows with islb 1, but only when gd_jzbz can be
    ''' read. It first reads the code segment lengths from the last gd_jzbz row with id 1, which the
    ''' parent-code and level expressions need. Errors are written to the export log and return
    ''' False, which stops OnMyTranProc.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        On Error GoTo Err1
        Dim strSQL As String

        Dim rsDbf As DataTable = Nothing

        strSQL = ""
        OnTranFA_Cate = False

        '新增类别代码长度 2010.3.2
        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            strSQL = "select * "
            strSQL = strSQL & " from " & fn_TBName("gd_jzbz", "z")
            strSQL = strSQL & " where z.id = 1"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSQL = UCase(strSQL)   '大写

            m_ClsForm.MyP8Client.ConnectionString = m_sConn
            m_ClsForm.MyP8Client.CommandText = strSQL
            rsDbf = m_ClsForm.MyP8Client.GetDataTable

            If IsNothing(rsDbf) OrElse rsDbf.Rows.Count = 0 Then
            Else
                iMaxLen = 0
                iMaxLevel = 1
                sLen = ""
                ' Reads len1 to len10 up to the first zero: 2, 2, 3, 0 gives sLen "223", iMaxLevel
                ' 3 and iMaxLen 7. With no gd_jzbz row these fields keep their previous values.
                For i = 1 To 10
                    If xFormat(rsDbf.Rows(rsDbf.Rows.Count - 1).Item("len" & i), iDataFormat.iInteger, Nothing) = 0 Then Exit For
                    sLen = sLen & xFormat(rsDbf.Rows(rsDbf.Rows.Count - 1).Item("len" & i), iDataFormat.iInteger, Nothing)
                    iMaxLevel = i
                    iMaxLen = iMaxLen + xFormat(rsDbf.Rows(rsDbf.Rows.Count - 1).Item("len" & i), iDataFormat.iInteger, Nothing)
                Next
            End If
        End If

        '固定资产导出
        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            strSQL = "select d.dm" '类别代码
            strSQL = strSQL & ",d.mc" '类别名称     
            ' The parent code and the level are cut from d.dm using the segment lengths in sLen.
            strSQL = strSQL & "," & xGetParentCode(m_DataBaseType, "d.dm", sLen) '上级代码，取前两码
            strSQL = strSQL & "," & xGetCodeLevel(m_DataBaseType, "d.dm", sLen) '级次


            '新增明细判断   2010.3.3
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then
                ' Detail flag is 1 when at most one category code starts with this code (only the
                ' code itself), and 0 when longer codes exist under it.
                strSQL = strSQL & ",(select iif(count(*)>1,0,1) "
            Else
                strSQL = strSQL & ",(select case when count(*)>1 then 0 else 1 end "
            End If

            strSQL = strSQL & " from " & fn_TBName("gd_kp")
            strSQL = strSQL & " where islb = 1"

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSQL = strSQL & " and dm like d.dm||'%')"
            Else
                strSQL = strSQL & " and dm like d.dm+'%')"
            End If

            strSQL = strSQL & " from " & fn_TBName("gd_kp", "d")
            strSQL = strSQL & " where d.islb = 1"
            strSQL = strSQL & " order by 1"
        Else
            ' Without gd_jzbz, the export call gets an empty query.
            strSQL = ""
        End If

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSQL = UCase(strSQL)   '大写

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Cate, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Cate = True

        Exit Function

Err1:
        Call CommLib.clsFile.xWriteLogs(sTmpExportPath, "导出固定资产类别失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' Exports fixed-asset cards (gd_kp rows with islb 0), joined to their method in gd_zjff. Cards
    ''' whose zj matches no method row are left out. The first column is the parent code cut by sLen
    ''' as left by OnTranFA_Cate. Without gd_jzbz, the export call gets an empty query.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim strSql As String = ""
        OnTranFA_Card = False


        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            strSql = "select " & xGetParentCode(m_DataBaseType, "c.dm", sLen) '大类代码
            strSql = strSql & ",c.dm" '固定资产编码
            strSql = strSql & ",c.bm" '类别编码
            strSql = strSql & ",c.mc" '固定资产名称
            strSql = strSql & ",c.gg" '规格
            strSql = strSql & ",c.dw" '计量单位
            strSql = strSql & ",c.num" '数量
            strSql = strSql & ",c.dt2" '购入日期
            strSql = strSql & ",z.mc" '折旧方法
            ' Life in months is yj_years × 12; 5 years gives 60.
            strSql = strSql & ",c.yj_years*12" '折旧年限
            strSql = strSql & ",c.yz" '已计提月数
            strSql = strSql & ",c.ljzj" '已提累计折旧
            ' The monthly amount is yjcz / yz, with a 0 result chosen when yz is 0.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                strSql = strSql & ",decode(c.yz,0,0,c.yjcz/c.yz)"
            Else
                strSql = strSql & "," & xSQL_Case(m_DataBaseType, "c.yz=0", "0", "c.yjcz/c.yz") '月折旧额
            End If
            strSql = strSql & " from " & fn_TBName("gd_kp", "c")
            strSql = strSql & " ," & fn_TBName("gd_zjff", "z")
            strSql = strSql & " where c.zj = z.id"
            strSql = strSql & " and c.islb = 0"
            strSql = strSql & " order by 1,2"
        Else
            strSql = ""
        End If
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)   '大写

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Card, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Card = True
    End Function

    ''' <summary>
    ''' Exports gd_mx rows with gdyy 11 for months BegPeriod to EndPeriod inclusive, sorted by month
    ''' and then card. The summary and contra account columns are left blank.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim strSql As String = ""
        OnTranFA_Depreciation = False


        strSql = "select MON"
        strSql = strSql & ",DT" '日期
        strSql = strSql & ",DM" '折旧卡片编码
        strSql = strSql & ",ZJ_YZ" '月折旧
        strSql = strSql & ",ZJ_YZJL" '月折旧率%
        strSql = strSql & ",ZJ" '折旧
        strSql = strSql & ",''" '摘要
        strSql = strSql & ",''" '对方科目      
        strSql = strSql & " from gd_mx"
        strSql = strSql & " where gdyy=11"
        strSql = strSql & " and MON between " & BegPeriod & " and " & EndPeriod
        strSql = strSql & " order by 1,3"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII Then strSql = UCase(strSql)   '大写

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Depreciation, m_ClsForm.MyP8Client, strSql, TranPgr) Then Exit Function
        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Depreciation = True
    End Function

#Region "检查数据库信息"

    ' 检查某个指定的表是否存在
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Counts a table as readable when a SELECT of the given field runs on m_sConn. It uses its
        ' own client, so the shared m_ClsForm client keeps its settings. Returns True only when
        ' Exec returns an empty string; any raised error leaves False.
        On Error GoTo Err1
        Dim rs As New P8Client(m_DataBaseType)
        Dim sql As String
        fn_Check = False
        sql = " select " & sField
        sql = sql & " from " & sTable
        rs.ConnectionString = m_sConn
        rs.CommandText = sql
        If rs.Exec() = "" Then fn_Check = True
        Exit Function
Err1:

    End Function
#End Region

End Class
