' Finds an accounting product's install folder and account books, lists each book as a tree node,
' and exports the checked books' periods, auxiliary categories and items, accounts, opening
' balances and vouchers as files through mExportClass. OnLoadTree picks one of four loaders, each
' returning an "AcctData" table whose rows (ZtBh, ZtName, Database, ServerName, DBType, DispName,
' FL) become node Tags. Selecting a node in OnLoadTreeItem builds m_sConn from that row, then
' OnLoadYear reads SYS000 into the year and period fields, and OnLoadPeriod turns those into the
' period list. OnTranProc creates the progress object pAvi, then GetNode walks the checked leaves
' and iniTranPar rebuilds the connection for each and calls OnTranBatch. OnMyTranProc builds the
' table prefix m_Table from CurYear and sID and runs the export steps in a fixed order, each using
' the shared m_DataBaseType to choose Access or SQL Server syntax.
Partial Public Class frmBee5x

	''' <summary>
	''' Settings handed to the base form in OnP8Start; its MyP8Client runs every query in this
	''' class, and its AcctUid, AcctPwd and AcctServer can be overwritten while connections are
	''' built.
	''' </summary>
	Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
	''' <summary>
	''' Keeps the file argument last passed to OnLoadTree.
	''' </summary>
	Private m_sFile As String = ""
    ''' <summary>
    ''' AcctData row of the node being loaded or exported; read by index, with 2 = Database, 3 =
    ''' ServerName, 4 = DBType and 6 = FL.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created anew by each OnTranProc; every export step checks xStoped after
    ''' writing and calls xAddStep once per finished file.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
	Private lPeriodCount As Integer 	'会计期间
	Private lDays As Integer		'每小月会计日
	'会计期间
	Private CurYear As Integer = iCurYear	'需转帐的年
	''' <summary>
	''' These start from shared values when the form is built and are refreshed from iCurYear,
	''' iBegPeriod and iEndPeriod at the start of OnMyTranProc, so export uses the selection current
	''' at that moment.
	''' </summary>
	Private BegPeriod As Integer = iBegPeriod '需转帐的起始月
	Private EndPeriod As Integer = iEndPeriod '需转帐的截止月
	''' <summary>
	''' Set from mFormInfo in OnLoadTree and then replaced by the DBType column of the selected row;
	''' every export query branches on it to choose iif or case syntax and bracketed table names.
	''' </summary>
	Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = Nothing
	Private iExportInfo As ArrayList = mArrExportInfo
	''' <summary>
	''' Passed to xExport_ToFile for the project, account, opening-balance and voucher files; the
	''' code here only ever sets it to 3.
	''' </summary>
	Private iMaxProjectCount As Integer
	'表结构
	Private mDBName As String = ""
	''' <summary>
	''' Connection string built by OnLoadTreeItem or iniTranPar; OnLoadYear sets it on MyP8Client
	''' before reading SYS000.
	''' </summary>
	Private m_sConn As String
	''' <summary>
	''' "Y" for rows from the INI loader and "N" from the other loaders (OnLoadAcct takes it from a
	''' query column holding 'N'); "Y" selects the stored account credentials for SQL Server.
	''' </summary>
	Private FL As String
	''' <summary>
	''' ServerName column of the current row; for INI-sourced Access rows this is the full database
	''' file path, which is passed as the database argument of the connection.
	''' </summary>
	Private sServer As String
    ''' <summary>
    ''' Filled from the first SYS000 row in OnLoadYear: iUse_Year from Use_Year, iCur_Year from
    ''' NIAN, iBegPrd from Use_Month and iEndPrd from YUE; OnLoadPeriod compares the chosen year
    ''' against the two years.
    ''' </summary>
    Private iUse_Year As Integer
    Private iCur_Year As Integer
    Private iBegPrd As Integer
    Private iEndPrd As Integer
    ''' <summary>
    ''' Table-name prefix set in OnMyTranProc as the 4-digit year followed by the 3-digit sID; for
    ''' year 2005 and sID "2" it is "2005002", so accounts are read from "2005002K8".
    ''' </summary>
    Private m_Table As String
    ''' <summary>
    ''' ID of the first SYS000 row with ID &gt; 0, stored as text; OnMyTranProc converts it back to
    ''' an integer to build m_Table.
    ''' </summary>
    Private sID As String = ""
    ''' <summary>
    ''' Taken from the text boxes when they are filled, otherwise from mFormInfo; only the
    ''' non-server connection branch passes these two values.
    ''' </summary>
    Private sUID As String = ""
    Private sPWD As String = ""

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' The base start is called first with Nothing, then again after this form has filled in its
    ''' settings: database collection, financial export only, Access and SQL Server as database
    ''' types, INI files matching "*Account*.ini" as account files and "*.BAC" files as data files.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access, CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        '===ACCOUNT===
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*Account*.ini"
        mFormInfo.AcctFileCaption = "小蜜蜂帐套文件(*Account*.ini)"
        '===DATA====
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.BAC"
        mFormInfo.DataFileCaption = "小蜜蜂数据文件(*.BAC)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim hTmp As Hashtable
        Dim arrValues, arrKeys As String()
        Dim lUserDatas, lProducts As Long
        Dim sTmp2 As String
        Dim sName, sPara As String
        Dim sTmp1, sVersion As String
        Dim sKey8 As String

        hTmp = New Hashtable
        OnP8Search = New ArrayList
        sPara = "" : sName = ""
        sKey8 = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer"
        ' One subkey per user under UserData; each one is searched independently, so a product
        ' installed for two users can produce two entries.
        arrKeys = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sKey8 & "\UserData", "")
        For lUserDatas = 0 To arrKeys.Length - 1
            sTmp1 = sKey8 & "\UserData\" & arrKeys(lUserDatas)
            arrValues = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sTmp1 & "\Products", "")
            For lProducts = 0 To arrValues.Length - 1
                sTmp2 = sTmp1 & "\Products\" & arrValues(lProducts)
                sName = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sTmp2 & "\InstallProperties", "DisplayName", ""))
                ' Only products whose display name contains the product text are kept; others are
                ' passed over without reading further values.
                If sName Like "*小蜜蜂*" Then '"小蜜蜂财务管理软件" or "小蜜蜂财务管理软件(8888)" or "小蜜蜂进销存管理软件 进销存 版" or "小蜜蜂进销存管理软件"
                    sVersion = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sTmp2 & "\InstallProperties", "DisplayVersion", ""))
                    If sVersion <> "" Then
                        sName &= "@" & sVersion
                    End If
                    ' Installs whose version starts with "8." (for example "8.3") are skipped and
                    ' produce no entry.
                    If sVersion Like "8.*" Then '8.3
                        Continue For
                    End If
                    ' The install folder is the value under Components\<product key> whose value
                    ' name is the product key itself.
                    sPara = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sTmp1 & "\Components\" & arrValues(lProducts), arrValues(lProducts), ""))
                    ' A trailing backslash is removed so callers can append "\file"; "C:\App\"
                    ' becomes "C:\App".
                    If Strings.Right(sPara, 1) = "\" Then
                        sPara = Strings.Left(sPara, Len(sPara) - 1)
                    End If
                    ' Only folders that exist on disk are returned, and each hit gets its own
                    ' Hashtable so entries do not share state.
                    If IO.Directory.Exists(sPara) Then
                        hTmp = New Hashtable
                        hTmp.Add("sName", sName)
                        hTmp.Add("sPara", sPara)
                        OnP8Search.Add(hTmp)
                    End If
                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' Tries three INI locations under StartPara in a fixed order, and the first one that exists
    ''' becomes both mFormInfo.mAcctFile and the server box text. An empty StartPara, no match or a
    ''' runtime error returns False. For StartPara "D:\Soft" the checks are
    ''' "D:\Soft\BeeAccount2004.ini", then the AccountIni.ini inside the subfolder, then
    ''' "D:\Soft\AccountIni.ini".
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Dim sFile, sTmp As String
        On Error GoTo hErr
        OnAutoSearch = False
        sFile = ""
        If StartPara <> "" Then
            sTmp = StartPara & "\BeeAccount2004.ini"
            If IO.File.Exists(sTmp) Then
                mFormInfo.mAcctFile = sTmp
                Me.cobServer.Text = sTmp
                Return True
            End If
            sTmp = StartPara & "\小蜜蜂财务管理\AccountIni.ini"
            If IO.File.Exists(sTmp) Then
                mFormInfo.mAcctFile = sTmp
                Me.cobServer.Text = sTmp
                Return True
            End If
            sTmp = StartPara & "\AccountIni.ini"
            If IO.File.Exists(sTmp) Then
                mFormInfo.mAcctFile = sTmp
                Me.cobServer.Text = sTmp
                OnAutoSearch = True
            End If
        End If
        Exit Function
hErr:
    End Function

    ''' <summary>
    ''' Builds AcctData rows from the sections of an INI file. Sections named "账套库…" supply
    ''' DataBaseName, Path, Name and DataType; the "Init" section supplies DataBaseName, PublicPath
    ''' and DataType, and its name is the database file name without extension. All other sections
    ''' are skipped. Database names are compared case-insensitively, so a name seen twice gives only
    ''' the first row.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        Dim dtTmp As DataTable
        Dim drItem As DataRow
        Dim lItems As Long
        Dim n As Long
        Dim m As Long
        Dim lRow As Long
        Dim sTmp, sFlag, sTmp1, sTmp2 As String
        On Error GoTo hErr

        OnLoadAcctFile = New DataTable
        ' A missing file returns the empty table created above, so OnLoadTree adds no nodes.
        If IO.File.Exists(sFile) = False Then Exit Function
        dtTmp = New DataTable
        dtTmp.TableName = "AcctData"
        dtTmp.Columns.Add("ZtBh") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("ZtName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("Database") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("ServerName") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("DBType") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        ' DBType is typed as the enum so OnLoadTreeItem and iniTranPar can assign it straight back
        ' to m_DataBaseType.
        dtTmp.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtTmp.Columns.Add("DispName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("FL") 'FL
        ' From here on the file read is mFormInfo.mAcctFile; the sFile argument only decides the
        ' existence check above.
        sFile = mFormInfo.mAcctFile
        ' m counts the rows added so far and bounds the duplicate scan below.
        m = 0
        lItems = CommLib.DBExpand.xReadProFileSectionNames(sFile, vRet)
        For n = 0 To lItems - 1
            sTmp1 = "" : sTmp2 = "" : sFlag = "" : sTmp = ""
            If vRet(n) Like "账套库*" Then
                sTmp1 = CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "DataBaseName"))
                sTmp2 = CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "Path"))
                sFlag = CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "Name"))
                sTmp = CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "DataType"))
            ElseIf vRet(n) = "Init" Then
                sTmp1 = CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "DataBaseName"))
                sTmp2 = Trim(CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "PublicPath")))
                sFlag = CommLib.clsComm.xGetFileNameWOExt(sTmp1)
                sTmp = CommLib.clsComm.OnlyText(CommLib.DBExpand.xReadProFile(sFile, vRet(n), "DataType"))
                ' A SQL Server "Init" section gets an empty database name, so the test at sTmp1 <>
                ' "" leaves it out.
                If sTmp = "SQLSERVER" Then
                    sTmp1 = ""
                End If
            Else
                sTmp1 = "" : sTmp2 = ""
            End If
            If Strings.Right(sTmp2, 1) = "\" Then
                sTmp2 = Strings.Left(sTmp2, Len(sTmp2) - 1)
            End If
            ' Both values are upper-cased, so "acc01.mdb" and "ACC01.MDB" count as the same
            ' database in the duplicate scan.
            sTmp2 = UCase(sTmp2)
            sTmp1 = UCase(sTmp1)
            If sTmp1 <> "" Then
                ' The scan stops early on a match, leaving lRow < m; when nothing matches, the VB
                ' For loop ends with lRow = m, which is the test that allows a new row.
                For lRow = 0 To m - 1
                    If dtTmp.Rows(lRow).Item("Database") <> "" Then
                        If dtTmp.Rows(lRow).Item("Database") = sTmp1 Then
                            Exit For
                        End If
                    End If
                Next

                If lRow = m Then
                    ' Sections without a path produce no row.
                    If sTmp2 <> "" Then
                        drItem = dtTmp.NewRow
                        drItem.Item("ZtBh") = sFlag
                        drItem.Item("ZtName") = sFlag & "(" & sTmp & ")"
                        drItem.Item("Database") = sTmp1
                        ' For SQL Server the path is the server name; for Access the server column
                        ' becomes the full file path, so "D:\DATA" with "ACC01.MDB" gives
                        ' "D:\DATA\ACC01.MDB".
                        If sTmp = "SQLSERVER" Then
                            drItem.Item("ServerName") = sTmp2
                        Else
                            drItem.Item("ServerName") = sTmp2 & "\" & sTmp1
                        End If
                        drItem.Item("DBType") = IIf(sTmp = "SQLSERVER", CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Access)
                        drItem.Item("DispName") = sFlag & "(" & sTmp & ")"
                        ' "Y" marks rows from this INI loader; OnLoadTreeItem and iniTranPar then
                        ' use the stored account credentials for SQL Server.
                        drItem.Item("FL") = "Y"
                        dtTmp.Rows.Add(drItem)
                        m = m + 1
                    End If
                End If
            End If
        Next
        Return dtTmp
' On error a message is shown and the empty table from the start of the method is returned.
hErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
	''' 获取账套
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
    Public Function OnLoadAcctMore() As DataTable
        ' Lists account books on a SQL Server by first reading the user databases from
        ' master.sysdatabases, leaving out the named system and sample databases. A second UNION
        ' ALL query then keeps only databases that contain a user table SYS000, returning each
        ' one's name. Rows are numbered "001", "002" and so on, with the database name as ZtName
        ' and Database and FL "N". For any other database type, or when either query finds
        ' nothing, Nothing is returned.
        Dim dtAcct As DataTable = Nothing
        Dim dtAcctTmp As DataTable = Nothing
        Dim dtTmp As DataTable = Nothing
        Dim sSQL, sConn As String
        Dim drItem As DataRow
        Dim i As Integer
        Dim m As Integer
        On Error GoTo hErr

        OnLoadAcctMore = dtAcct
        If m_DataBaseType <> CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            Exit Function
        End If
        ' With bolConWithServer the server box text is the whole server address; otherwise IP,
        ' instance and port come from their own boxes. Both connect to "master".
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtAcctTmp = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(dtAcctTmp) OrElse dtAcctTmp.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无小蜜蜂帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To dtAcctTmp.Rows.Count - 1
            If sSQL <> "" Then
                sSQL = sSQL & " Union All "
            End If
            ' The database name is written twice: as a string literal with ' doubled, and as a
            ' bracketed identifier with ] doubled. For a database named a]b the FROM part reads
            ' [a]]b].dbo.sysobjects.
            sSQL = sSQL & " select '" & Replace(CommLib.clsComm.xFormat(dtAcctTmp.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSQL = sSQL & " from [" & Replace(CommLib.clsComm.xFormat(dtAcctTmp.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            ' A user table named SYS000 is what marks a database as an account book here;
            ' databases without it add no row to the union.
            sSQL = sSQL & " where upper(name) ='SYS000' and type ='U'"
        Next
        If sSQL <> "" Then
            ' One ORDER BY at the end sorts the whole union by database name.
            sSQL = sSQL & " order by 1"
        End If
        If sSQL = "" Then
            CommLib.ModPub.MsgBox("无小蜜蜂帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtAcct = mFormInfo.MyP8Client.GetDataTable
        Dim dtTmp1 As DataTable
        dtTmp1 = New DataTable
        dtTmp1.TableName = "AcctData"
        dtTmp1.Columns.Add("ZtBh") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("ZtName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("Database") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("ServerName") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("DBType") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtTmp1.Columns.Add("DispName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("FL") 'FL
        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无小蜜蜂帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To dtAcct.Rows.Count - 1
            If CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                drItem = dtTmp1.NewRow
                ' The number comes from the result position, so i = 0 gives "001"; a row skipped
                ' for an empty name still uses up its number.
                drItem.Item("ZtBh") = Format(i + 1, "000")
                drItem.Item("ZtName") = CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                drItem.Item("Database") = CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                ' The server column holds the server box text even when the connection was built
                ' from the IP, instance and port fields.
                drItem.Item("ServerName") = Me.cobServer.Text
                drItem.Item("DBType") = m_DataBaseType
                drItem.Item("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                drItem.Item("FL") = "N"
                dtTmp1.Rows.Add(drItem)
            End If
        Next

        Return dtTmp1
hErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the account list from the view dbo.V7ACCLIST (connecting to "master" for SQL Server,
    ''' with an empty database name otherwise). The query returns five columns; the code maps column
    ''' 0 (ACCOUNTNAME) to ZtName and DispName, column 1 (DNAME) to Database, and column 4 (the
    ''' constant 'N') to FL. On an empty result or an error it returns the empty, column-less table
    ''' assigned to the return value at the start.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim dtAcct As DataTable
        Dim sSQL, sConn, sDatabase As String
        Dim i As Integer
        Dim drItem As DataRow
        On Error GoTo hErr
        dtAcct = New DataTable
        sDatabase = ""

        OnLoadAcct = dtAcct
        Select Case m_DataBaseType
            Case CommLib.DBExpand.eDataBaseType.eDB_SQLServer
                sDatabase = "master"
        End Select
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDatabase, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDatabase, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = "select ACCOUNTNAME,"
        sSQL = sSQL & " DNAME,"
        sSQL = sSQL & " '',"
        ' The enum is joined into the SQL as its numeric text, so the fourth column holds a number
        ' in quotes.
        sSQL = sSQL & " '" & m_DataBaseType & "',"
        sSQL = sSQL & " 'N' "
        sSQL = sSQL & " from dbo.V7ACCLIST "
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtAcct = mFormInfo.MyP8Client.GetDataTable

        Dim dtTmp1 As DataTable
        dtTmp1 = New DataTable
        dtTmp1.TableName = "AcctData"
        dtTmp1.Columns.Add("ZtBh") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("ZtName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("Database") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("ServerName") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("DBType") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtTmp1.Columns.Add("DispName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp1.Columns.Add("FL") 'FL
        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无小蜜蜂帐套!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To dtAcct.Rows.Count - 1
            If CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                drItem = dtTmp1.NewRow
                ' Numbering follows the result position: the first row gets "001" and DispName
                ' "001|<account name>".
                drItem.Item("ZtBh") = Format(i + 1, "000")
                drItem.Item("ZtName") = CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                drItem.Item("Database") = CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                drItem.Item("ServerName") = Me.cobServer.Text
                drItem.Item("DBType") = m_DataBaseType
                drItem.Item("DispName") = Format(i + 1, "000") & "|" & CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                drItem.Item("FL") = CommLib.clsComm.xFormat(dtAcct.Rows(i).Item(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dtTmp1.Rows.Add(drItem)
            End If
        Next

        Return dtTmp1
hErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Wraps one chosen data file as a single Access row with ZtBh 1 and FL "N". A missing file
    ''' returns Nothing, and OnLoadTree then leaves the tree empty. For "D:\x\ACC.BAC" the node text
    ''' is "1|ACC" and Database is the full path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtTmp, dtTmp2 As DataTable
        Dim drItem As DataRow
        dtTmp2 = Nothing
        OnLoadDataFile = dtTmp2
        If IO.File.Exists(sFile) = False Then Exit Function
        dtTmp = New DataTable
        'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.TableName = "AcctData"
        dtTmp.Columns.Add("ZtBh") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("ZtName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("Database") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("ServerName") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("DBType") ''    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtTmp.Columns.Add("DispName") '    'ZtBh,ZtName,Database,ServerName,DBType,DispName,FL
        dtTmp.Columns.Add("FL") 'FL
        If IO.File.Exists(sFile) Then
            drItem = dtTmp.NewRow
            drItem.Item("ZtBh") = 1
            drItem.Item("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            drItem.Item("Database") = sFile
            drItem.Item("ServerName") = Me.cobServer.Text
            drItem.Item("DBType") = CommLib.DBExpand.eDataBaseType.eDB_Access
            drItem.Item("DispName") = 1 & "|" & CommLib.clsComm.xGetFileNameWOExt(sFile)
            drItem.Item("FL") = "N"
            dtTmp.Rows.Add(drItem)
        End If
        OnLoadDataFile = dtTmp
    End Function

    ''' <summary>
    ''' Reads the first SYS000 row with ID &gt; 0 (lowest ID) over m_sConn, so OnLoadTreeItem must
    ''' set m_sConn first. Columns: 0 ID to sID, 1 Name to the customer box, 4 Use_Month, 5
    ''' Use_Year, 6 NIAN, 7 YUE. The base is reset with 0, 0 and then given Use_Year as the first
    ''' argument and NIAN as the second; with no rows, a message is shown and 0, 0 is passed again.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim BegYear As Integer
        Dim EndYear As Integer
        Dim sSQL As String
        Dim dtTmp As DataTable
		MyBase.OnLoadYear(0, 0)
		On Error GoTo hErr
        sSQL = ""
        sSQL = "select ID"
        sSQL = sSQL & ",Name"
        ' The server text becomes a string literal with ' doubled, so a path containing a quote
        ' still gives valid SQL.
        sSQL = sSQL & ",'" & Replace(sServer, "'", "''") & "'"
        sSQL = sSQL & ",BWB"
        sSQL = sSQL & ",Use_Month"
        sSQL = sSQL & ",Use_Year"
        sSQL = sSQL & ",NIAN"
        sSQL = sSQL & ",YUE"
        sSQL = sSQL & " from SYS000 "
        sSQL = sSQL & " where ID > 0"
        sSQL = sSQL & " order by ID"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtTmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("小蜜蜂5x财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
        Else
            sID = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            EndYear = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(5), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            BegYear = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(6), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iUse_Year = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(5), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iCur_Year = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(6), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iBegPrd = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(4), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iEndPrd = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(7), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            txtCustName.Text = CommLib.clsComm.xFormat(dtTmp.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        End If
        MyBase.OnLoadYear(EndYear, BegYear)
        Exit Function
hErr:
        ' An error skips the second base call, so the base keeps the 0, 0 passed at the start.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds the list of period numbers for mFormInfo.iBegYear from the fields set by OnLoadYear,
    ''' which therefore has to run first. The start is Use_Month only in the Use_Year year and 1
    ''' otherwise; the end is YUE only in the NIAN year and 12 otherwise. With Use_Year 2004,
    ''' Use_Month 3, NIAN 2005 and YUE 6, year 2004 gives 3..12 and year 2005 gives 1..6. If the
    ''' start is past the end, the list is empty. The arrPeriod argument is not read.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

		On Error GoTo hErr
		MyBase.OnLoadPeriod(Nothing)
        Dim dtTmp As DataTable = Nothing
        Dim i As Integer
        Dim arrLoadPeriod As ArrayList
        arrLoadPeriod = New ArrayList
        CurYear = mFormInfo.iBegYear
        iEndPeriod = iEndPrd
        If CurYear = iUse_Year Then
            ' iBegPeriod and iEndPeriod are the shared values that OnMyTranProc later copies into
            ' BegPeriod and EndPeriod.
            iBegPeriod = iBegPrd
        Else
            iBegPeriod = 1
        End If
        If CurYear = iCur_Year Then
            iEndPeriod = iEndPrd
        Else
            iEndPeriod = 12
        End If
        For i = iBegPeriod To iEndPeriod
            arrLoadPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(arrLoadPeriod)
        Exit Function
hErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Chooses the loader from two settings: Access with account-file style reads the INI file,
    ''' Access otherwise wraps the data file, SQL Server with account-file style reads V7ACCLIST,
    ''' and SQL Server otherwise scans the server catalog. Each row becomes a root node whose text
    ''' is column 5 (DispName) and whose Tag is the DataRow itself, and the first account is then
    ''' selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim dtAcct As DataTable
        Dim i As Integer
        Dim NodeFl As TreeNode
        On Error GoTo hErr
        ' Refreshed before the loaders run because OnLoadAcctMore and OnLoadAcct both branch on
        ' this field.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        dtAcct = Nothing
        m_sFile = sFile
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                dtAcct = OnLoadAcctFile(mFormInfo.mAcctFile)
            Else
                dtAcct = OnLoadDataFile(sFile)
            End If
        Else
            If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                dtAcct = OnLoadAcct()
            Else
                dtAcct = OnLoadAcctMore()
            End If
        End If

        ' The tree was cleared above, so a Nothing result leaves it empty.
        If IsNothing(dtAcct) Then Exit Sub
        For i = 0 To dtAcct.Rows.Count - 1
            NodeFl = Me.TVItems.Nodes.Add(dtAcct.Rows(i).Item(5))
            NodeFl.Tag = dtAcct.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
		Exit Sub
hErr: 
		CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
		Exit Sub
	End Sub

	''' <summary>
	''' Handles only nodes whose Tag is an AcctData row. It copies the row into the connection
	''' fields, builds m_sConn, then calls OnLoadYear and OnLoadPeriod in that order, because the
	''' period range depends on the years and months that OnLoadYear reads.
	''' </summary>
	Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
		If e.Tag.GetType Is GetType(DataRow) Then
			vAcct = e.Tag
			mDBName = vAcct.Item(2)
            FL = vAcct.Item(6)
            m_DataBaseType = vAcct.Item(4)
			sServer = vAcct.Item(3)

            ' Text box values take priority over the stored account credentials; the result is
            ' used only by the non-server connection below.
            If Me.txtUID.Text <> "" Then
                sUID = Me.txtUID.Text
            Else
                sUID = mFormInfo.AcctUid
            End If

            If Me.txtPWD.Text <> "" Then
                sPWD = Me.txtPWD.Text
            Else
                sPWD = mFormInfo.AcctPwd
            End If
            txtCustName.Text = e.Text

            ' With bolConWithServer there are three cases. SQL Server with FL "Y" uses the stored
            ' credentials. SQL Server with another FL first writes a fixed user, password and the
            ' workgroup file path under SupportPath into mFormInfo. Access writes the same values.
            ' Those writes persist, so the fallback credentials for later nodes become the fixed
            ' ones.
            If bolConWithServer Then '链接主数据库
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                    If FL = "Y" Then
                        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, sServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                    Else
                        mFormInfo.AcctUid = "Bee2004"
                        mFormInfo.AcctPwd = "YOUR_DAO_PASSWORD"
                        mFormInfo.AcctServer = CommLib.clsFile.SupportPath & "Access\Bee2004SystemDB.mdw"
                        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, sServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                    End If
                Else
                    mFormInfo.AcctUid = "Bee2004"
                    mFormInfo.AcctPwd = "YOUR_DAO_PASSWORD"
                    mFormInfo.AcctServer = CommLib.clsFile.SupportPath & "Access\Bee2004SystemDB.mdw"
                    ' For Access the arguments swap roles: sServer (the full database file path)
                    ' goes in the database position and the workgroup file path goes in the server
                    ' position.
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sServer, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                End If

            Else '只链接当前数据库
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, sUID, sPWD, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The selected connection is already on MyP8Client, so both loads read the book that
            ' was just selected.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks the children of e, which is a TreeView or a TreeNode; both expose Nodes, and the call
    ''' is late-bound. A checked leaf whose Tag is a DataRow is exported through iniTranPar; every
    ''' other node is searched recursively, so checked leaves under unchecked parents are still
    ''' found. It returns True when a match occurs directly among e's children.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim objNode As TreeNode
        For Each objNode In e.Nodes()
            If objNode.Checked = True AndAlso objNode.Nodes.Count = 0 AndAlso objNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(objNode)
            Else
                Call GetNode(objNode)
            End If
        Next objNode
    End Function

    ''' <summary>
    ''' Prepares one checked book for export: it takes the same fields and connection rules as
    ''' OnLoadTreeItem, sets sCompanyName from the node text, and runs OnTranBatch on the new
    ''' connection. OnLoadYear is not called here, so sID and the period fields stay as the last
    ''' node selection left them.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        FL = vAcct.Item(6)
        m_DataBaseType = vAcct.Item(4)
        sServer = vAcct.Item(3)

        If Me.txtUID.Text <> "" Then
            sUID = Me.txtUID.Text
        Else
            sUID = mFormInfo.AcctUid
        End If

        If Me.txtPWD.Text <> "" Then
            sPWD = Me.txtPWD.Text
        Else
            sPWD = mFormInfo.AcctPwd
        End If

        ' Node text "001|ACC01" gives company name "ACC01"; text without "|" is used whole,
        ' trimmed.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then '链接主数据库
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                If FL = "Y" Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, sServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                Else
                    mFormInfo.AcctUid = "Bee2004"
                    mFormInfo.AcctPwd = "YOUR_DAO_PASSWORD"
                    mFormInfo.AcctServer = CommLib.clsFile.SupportPath & "Access\Bee2004SystemDB.mdw"
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, sServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
                End If
            Else
                mFormInfo.AcctUid = "Bee2004"
                mFormInfo.AcctPwd = "YOUR_DAO_PASSWORD"
                mFormInfo.AcctServer = CommLib.clsFile.SupportPath & "Access\Bee2004SystemDB.mdw"
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sServer, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

        Else '只链接当前数据库
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, sUID, sPWD, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when the input check fails. Otherwise it creates the progress bar before walking the
    ''' tree, because every export step reads pAvi. The step count comes from clsProStep, and
    ''' mFormInfo.TranPgr shares the same progress object. OnTranBatchOK runs once after all checked
    ''' books have been handled.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim pSteps As p8Form.clsProStep
        If OnCheckInput() = False Then Exit Function
		pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        pSteps = New p8Form.clsProStep(Me)
		pAvi.xSetProgressStep(pSteps.OnGetSetp(), 0)
		Call GetNode(Me.TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Returns True only after every selected step succeeded and OnExportOK ran; a failed or
    ''' stopped step returns False with OnExportOK skipped. The definition file gets the period
    ''' count EndPeriod - BegPeriod + 1, for example 4 for periods 3 to 6.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

		OnMyTranProc = False
		'会计期间
		CurYear = iCurYear	'需转帐的年
		BegPeriod = iBegPeriod '需转帐的起始月
		EndPeriod = iEndPeriod '需转帐的截止月
		sExportPath = sTmpExportPath
		iExportInfo = mArrExportInfo
        iMaxProjectCount = 3
        OnMyTranProc = False
        '==>创建基础目录
        pAvi.xSetTipText("正在创建主文件...")
        ' sID is turned into an integer before the "000" format, so year 2005 with sID "12" gives
        ' the prefix "2005012".
        m_Table = Format(CurYear, "0000") & Format(CommLib.clsComm.xFormat(sID, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0), "000")

        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
		pAvi.xAddStep()
		' The export order is periods, auxiliary categories, auxiliary items, accounts, opening
		' balances, then vouchers. Each step runs only if its file type was selected, and a failed
		' step ends the export.
		If (iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin)) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            '会计科目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            '初期余额
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '凭证
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True '完毕
    End Function

	''' <summary>
	''' Writes twelve monthly periods for CurYear without a query. The xStoped check after the write
	''' makes a user stop end the whole export with False.
	''' </summary>
	Private Function OnTranPeriod() As Boolean
		Dim sSQL As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
		pAvi.xAddStep()
        OnTranPeriod = True
	End Function

	Private Function OnTranProjectType() As Boolean
		Dim sSQL As String = ""
        OnTranProjectType = False
        ' iMaxProjectCount is also set to 3 in OnMyTranProc, so the later exports receive 3 even
        ' when this export is not selected.
        iMaxProjectCount = 3
        ' The three category rows W, B and G come from constants; DISTINCT over sys000 yields each
        ' once when sys000 has at least one row, and ORDER BY 1 returns them as B, G, W.
        sSQL = "SELECT distinct 'W'"
        sSQL = sSQL & ",'往来核算' from sys000"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " SELECT distinct 'B'"
        sSQL = sSQL & ",'部门核算' from sys000"
        sSQL = sSQL & " Union All"
        sSQL = sSQL & " SELECT distinct 'G'"
        sSQL = sSQL & ",'个人核算' from sys000"
        sSQL = sSQL & " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports auxiliary items as one union: customers from K4 (W, KHBH, KHName), departments from
    ''' K1 (B, bm, mc) and staff from K2 (G, bm, mc), each with an empty parent and two constant 1
    ''' columns.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sSQL = "select 'W',KHBH"
            sSQL = sSQL & ",KHName,'',1,1"
            sSQL = sSQL & " from " & m_Table & "K4"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " select 'B',bm"
            sSQL = sSQL & ",mc,'',1,1"
            sSQL = sSQL & " from " & m_Table & "K1"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " select 'G',bm"
            sSQL = sSQL & ",mc,'',1,1"
            sSQL = sSQL & " from " & m_Table & "K2"
        Else
            ' The SQL Server branch brackets each table name because the prefix starts with
            ' digits, which T-SQL only accepts as a delimited identifier.
            sSQL = "select 'W',KHBH"
            sSQL = sSQL & ",KHName,'',1,1"
            sSQL = sSQL & " from [" & m_Table & "K4]"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " select 'B',bm"
            sSQL = sSQL & ",mc,'',1,1"
            sSQL = sSQL & " from [" & m_Table & "K1]"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " select 'G',bm"
            sSQL = sSQL & ",mc,'',1,1"
            sSQL = sSQL & " from [" & m_Table & "K2]"
        End If
        ' Sorting by letter and then by code groups the items under their category.
        sSQL = sSQL & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports accounts from K8, left-joined to K0 on KMLB = dm to get the category ID, so an
    ''' account without a category keeps a NULL ID. The balance side is 1 for 'J' and -1 otherwise.
    ''' The count of auxiliary flags ranges from 0 to 3, followed by one letter column for each
    ''' flag. Example: USE_KH and USE_ZY set gives count 2 and letters 'W', '', 'G'.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = "", sFile As String = ""
        OnTranAccount = False
        sSQL = "SELECT a.kmbm"
        sSQL = sSQL & ",a.kmmc"
        sSQL = sSQL & ",b.ID"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & ",iif(YEFX= 'J',1,-1)"
            sSQL = sSQL & ",iif(USE_KH= 'Y',1,0)+iif(USE_BM= 'Y',1,0)+iif(USE_ZY= 'Y',1,0)"
            sSQL = sSQL & ",iif(USE_KH= 'Y','W','')"
            sSQL = sSQL & ",iif(USE_BM= 'Y','B','')"
            sSQL = sSQL & ",iif(USE_ZY= 'Y','G','')"
            sSQL = sSQL & " FROM " & m_Table & "K8 as a"
            sSQL = sSQL & " Left Join " & m_Table & "K0 as b"
            sSQL = sSQL & " On a.KMLB = b.dm"
        Else
            '2000
            sSQL = sSQL & ",case when YEFX = 'J' then 1 else -1 end "
            sSQL = sSQL & ",case when USE_KH= 'Y' then 1 else 0 end + case when USE_BM= 'Y' then 1 else 0 end +case when USE_ZY= 'Y' then 1 else 0 end"
            sSQL = sSQL & ",case when USE_KH= 'Y' then 'W' else '' end "
            sSQL = sSQL & ",case when USE_BM= 'Y' then 'B' else '' end "
            sSQL = sSQL & ",case when USE_ZY= 'Y' then 'G' else '' end "
            sSQL = sSQL & " FROM [" & m_Table & "K8] as a"
            sSQL = sSQL & " Left Join [" & m_Table & "K0] as b"
            sSQL = sSQL & " On a.KMLB = b.dm"
        End If
        sSQL = sSQL & " Order By a.kmbm"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Has two modes. When OnIsZZGLBal holds, one query per period is run from BegPeriod to
    ''' EndPeriod: the balance uses the suffix of the previous period and the debit and credit
    ''' columns use the current one. The first query writes the file and the later ones append to
    ''' it. Otherwise a single opening balance as of BegPeriod - 1 is exported as a union of plain,
    ''' customer, department and staff balances. Amounts are signed by YEFX, 'J' giving +1 and
    ''' anything else -1.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer

        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = "SELECT y.KMBM, "
                sSQL = sSQL & i
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                    ' Access needs the parentheses around the first join once a second join
                    ' follows; the SQL Server branch leaves them out.
                    sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * y.ZYE" & i - 1 & " as Bal"
                    sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * s.SYE" & i - 1 & " as Qty"
                    sSQL = sSQL & ",y.ZYJ" & i
                    sSQL = sSQL & ",y.ZYD" & i
                    sSQL = sSQL & ",s.SYJ" & i
                    sSQL = sSQL & ",s.SYD" & i
                    sSQL = sSQL & " FROM (" & m_Table & "KB as y "
                    sSQL = sSQL & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm ) "
                    sSQL = sSQL & " LEFT JOIN " & m_Table & "KA as s on s.KMBM=y.KMBM "
                Else
                    ' In this branch the balance and quantity columns take their suffix from
                    ' i - 1 on every pass, while the debit and credit columns follow i.
                    sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * y.ZYE" & i - 1 & " as Bal"
                    sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * s.SYE" & i - 1 & " as Qty"
                    sSQL = sSQL & ",y.ZYJ" & i
                    sSQL = sSQL & ",y.ZYD" & i
                    sSQL = sSQL & ",s.SYJ" & i
                    sSQL = sSQL & ",s.SYD" & i
                    sSQL = sSQL & " FROM [" & m_Table & "KB] as y "
                    sSQL = sSQL & " left join [" & m_Table & "K8] as b on y.KMBM=b.kmbm "
                    sSQL = sSQL & " LEFT JOIN [" & m_Table & "KA] as s on s.KMBM=y.KMBM "
                End If
                ' Only rows whose marker column equals '$$$' are exported.
                sSQL = sSQL & " where y.ZWBZL = '$$$'"
                sSQL = sSQL & " order by 1"
                ' The append flag is i > BegPeriod, so with BegPeriod 3 the period-3 query creates
                ' the file and periods 4 onward are added to it.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            ' One step is added for the whole loop, so progress counts one step per file rather
            ' than per period.
            pAvi.xAddStep()
        Else
            ' Each union part fills the auxiliary columns it does not use with '' or '无', so all
            ' four parts have the same six columns.
            sSQL = "SELECT y.KMBM "
            sSQL = sSQL & ",'' as fCustID"
            sSQL = sSQL & ",'' as fBMID"
            sSQL = sSQL & ",'' as fZYID"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                ' The column suffix is BegPeriod - 1, so an export from period 1 reads ZYE0 and
                ' SYE0.
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * y.ZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * s.SYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM (" & m_Table & "KB as y "
                sSQL = sSQL & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm ) "
                sSQL = sSQL & " LEFT JOIN " & m_Table & "KA as s on s.KMBM=y.KMBM "
            Else
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * y.ZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * s.SYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM [" & m_Table & "KB] as y "
                sSQL = sSQL & " left join [" & m_Table & "K8] as b on y.KMBM=b.kmbm "
                sSQL = sSQL & " LEFT JOIN [" & m_Table & "KA] as s on s.KMBM=y.KMBM "
            End If
            sSQL = sSQL & " where y.ZWBZL = '$$$'"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " SELECT y.KMBM "
            ' Customer balances come from KE, with quantities from KD matched on both account and
            ' customer code.
            sSQL = sSQL & ",y.KHBM as fCustID"
            sSQL = sSQL & ",'无' as fBMID"
            sSQL = sSQL & ",'无' as fZYID"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * y.KZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * s.KSYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM (" & m_Table & "KE as y"
                sSQL = sSQL & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
                sSQL = sSQL & " LEFT JOIN " & m_Table & "KD as s on y.KMBM=s.KMBM and y.KHBM=s.KHBM"
            Else
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * y.KZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * s.KSYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM [" & m_Table & "KE] as y"
                sSQL = sSQL & " left join [" & m_Table & "K8] as b on y.KMBM=b.kmbm "
                sSQL = sSQL & " LEFT JOIN [" & m_Table & "KD] as s on y.KMBM=s.KMBM and y.KHBM=s.KHBM"
            End If
            sSQL = sSQL & " where y.KZWBZL = '$$$'"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " SELECT y.KMBM "
            sSQL = sSQL & ",'无' as fCustID"
            ' Department balances come from KH, with quantities from KG matched on account and
            ' department code.
            sSQL = sSQL & ",y.BMBM as fBMID"
            sSQL = sSQL & ",'无' as fZYID"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * y.BZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * s.BSYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM (" & m_Table & "KH as y"
                sSQL = sSQL & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
                sSQL = sSQL & " LEFT JOIN " & m_Table & "KG as s on y.KMBM=s.KMBM and y.BMBM=s.BMBM"
            Else
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * y.BZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * s.BSYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM [" & m_Table & "KH] as y"
                sSQL = sSQL & " left join [" & m_Table & "K8] as b on y.KMBM=b.kmbm "
                sSQL = sSQL & " LEFT JOIN [" & m_Table & "KG] as s on y.KMBM=s.KMBM and y.BMBM=s.BMBM"
            End If
            sSQL = sSQL & " where y.BZWBZL = '$$$'"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " SELECT y.KMBM "
            sSQL = sSQL & ",'无' as fCustID"
            sSQL = sSQL & ",'无' as fBMID"
            ' Staff balances come from KK, with quantities from KJ matched on account and staff
            ' code.
            sSQL = sSQL & ",y.ZYBM as fZYID"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * y.ZZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",iif(b.YEFX='J',1,-1) * s.ZSYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM (" & m_Table & "KK as y"
                sSQL = sSQL & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
                sSQL = sSQL & " LEFT JOIN " & m_Table & "KJ as s on y.KMBM=s.KMBM and y.ZYBM=s.ZYBM"
            Else
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * y.ZZYE" & BegPeriod - 1 & " as Bal"
                sSQL = sSQL & ",(case when b.YEFX='J' then 1 else -1 end) * s.ZSYE" & BegPeriod - 1 & " as Qty"
                sSQL = sSQL & " FROM [" & m_Table & "KK] as y"
                sSQL = sSQL & " left join [" & m_Table & "K8] as b on y.KMBM=b.kmbm "
                sSQL = sSQL & " LEFT JOIN [" & m_Table & "KJ] as s on y.KMBM=s.KMBM and y.ZYBM=s.ZYBM"
            End If
            sSQL = sSQL & " where y.ZZWBZL = '$$$'"
            ' The sort is by account code and then by the customer column.
            sSQL = sSQL & " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines from P1 (m), joined to their headers in P2 (b) on voucher number,
    ''' category and month, and to P0 (p) for the category name. Only months from BegPeriod to
    ''' EndPeriod inclusive are included. Amount and quantity are each split into debit and credit
    ''' columns by jd = 'J'. Rows are sorted by month, category, voucher number and line bh, so the
    ''' lines of one voucher stay together.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            ' iif(1=1,NULL,0) puts NULL in the first column, matching the SELECT NULL of the SQL
            ' Server branch.
            sSQL = "SELECT iif(1=1,NULL,0)"
            ' Access pads the date with Format, giving "2005-03-07", while the SQL Server convert
            ' below gives "2005-3-7"; both start with CurYear rather than a stored year.
            sSQL = sSQL & ",'" & CurYear & "-' + Format(m.yue,'00') + '-' + Format(m.ri,'00')"
        Else
            sSQL = "SELECT NULL"
            sSQL = sSQL & ",'" & CurYear & "-' + convert(varchar(2),m.yue) + '-' + convert(varchar(2),m.ri)"
        End If
        sSQL = sSQL & ",m.Yue"
        sSQL = sSQL & ",p.mc"
        sSQL = sSQL & ",m.pdh"
        sSQL = sSQL & ",b.fjzs"
        sSQL = sSQL & ",m.kmh"
        sSQL = sSQL & ",m.khbm"
        sSQL = sSQL & ",m.bmbm"
        sSQL = sSQL & ",m.zybm"
        sSQL = sSQL & ",m.zy"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sSQL = sSQL & ",iif(m.jd = 'J',m.je,0)"
            sSQL = sSQL & ",iif(m.jd = 'J',0,m.je)"
            sSQL = sSQL & ",iif(m.jd = 'J',m.sl,0)"
            sSQL = sSQL & ",iif(m.jd = 'J',0,m.sl)"
            sSQL = sSQL & ",b.jzr"
            sSQL = sSQL & " from (" & m_Table & "P2 AS b "
            sSQL = sSQL & " INNER JOIN " & m_Table & "P1 AS m ON b.pdh = m.pdh AND b.lb = m.lb AND b.yue = m.yue)"
            sSQL = sSQL & " INNER JOIN " & m_Table & "P0 AS p ON p.dm = m.lb"
        Else
            sSQL = sSQL & ",case when m.jd = 'J' then m.je else 0 end "
            sSQL = sSQL & ",case when m.jd = 'J' then 0 else m.je end "
            sSQL = sSQL & ",case when m.jd = 'J' then m.sl else 0 end "
            sSQL = sSQL & ",case when m.jd = 'J' then 0 else m.sl end "
            sSQL = sSQL & ",b.jzr"
            sSQL = sSQL & " from [" & m_Table & "P2] AS b "
            sSQL = sSQL & " INNER JOIN [" & m_Table & "P1] AS m ON b.pdh = m.pdh AND b.lb = m.lb AND b.yue = m.yue"
            sSQL = sSQL & " INNER JOIN [" & m_Table & "P0] AS p ON p.dm = m.lb"
        End If
        sSQL = sSQL & " where m.yue between " & BegPeriod & " and " & EndPeriod
        sSQL = sSQL & " order by m.yue,m.lb,m.pdh,m.bh"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Reports whether the user selected this file type, by looking up its Val value in the shared
    ''' list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
