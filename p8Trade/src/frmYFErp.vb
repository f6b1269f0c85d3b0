' Collects finance data from an installed server: it finds the server through the Windows
' Uninstall registry entries and INI files, lists its databases and account sets in a tree, and
' exports the checked account sets to files. OnP8Search offers each detected server as a
' "type|server|user" string, and OnAutoSearch splits that string back into the connection fields.
' OnLoadTree reads the databases from the system database, or falls back to a database search, and
' then reads each database's TXT_SUBDB account sets. OnLoadTreeItem then loads the year range and
' period list for the clicked account. OnTranProc walks the checked account leaves, and for each
' one iniTranPar sets mDBName, m_SUBDB_CODE and m_DataConn before calling OnTranBatch.
' OnMyTranProc runs the period, project type, project, account, balance and voucher queries using
' those fields.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports p8Form.clsForm
Imports SysProg.clsStr

''' <summary>
''' Form-level fields such as mDBName, sAcct, m_SUBDB_CODE and m_DataConn are shared by the
''' tree-loading methods and the export steps. Whichever method set them last decides which database
''' and account set the next query uses.
''' </summary>
Public Class frmYFErp

#Region "接口"
    ''' <summary>
    ''' Allows Oracle and SQL Server, offers only the finance export kind, and makes Oracle the
    ''' default database type. The base start is called once with Nothing before mFormInfo is filled
    ''' in, and again with mFormInfo afterwards.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Returns one Hashtable per detected source, with keys "sName" and "sPara". sPara is built as
    ''' "type|server|user", the layout OnAutoSearch expects. The application-server check is made
    ''' first and the data-engine check second, and either one, both or neither may add an entry.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim i As Long
        Dim sName As String = ""                        '名称
        Dim sPath As String = ""                        '程序路径
        Dim TmpilPrgType As DBExpand.eDataBaseType
        Dim bolIn As Boolean
        Dim iHash As New Hashtable
        Dim iArr As New ArrayList
        Dim sServer As String = ""
        Dim sUID As String = ""
        Dim sType As String = ""

        ' Scans the subkeys of the machine-wide Uninstall key and reads each one's DisplayName. A
        ' match on the exact name pattern then leads to the program's shortcut.
        Dim RegAbendInfo() As String = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")
        For i = 0 To RegAbendInfo.Length - 1
            sName = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & RegAbendInfo(i), "DisplayName", "")

            ' The pattern has no wildcards, so Like matches only a DisplayName equal to it.
            bolIn = sName Like ("远方企业引擎应用服务器 V6")
            If bolIn Then
                ' The shortcut is first looked for under the current user's Programs folder.
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
                sPath = sPath + "\远方企业引擎V6\V6服务器管理器.lnk"
                bolIn = IO.File.Exists(sPath)
                If bolIn Then
                    ' The shortcut is resolved to its target executable, and xGetPath removes the
                    ' file name so that only the install folder remains.
                    sPath = Lnkrder(sPath)
                    sPath = xGetPath(sPath)
                    Exit For
                Else
                    ' If the per-user shortcut is missing, the user-name segment of the path is
                    ' swapped for "\All Users\" to try the shared Start menu. For example,
                    ' "...\Users\bob\...\x.lnk" becomes "...\Users\All Users\...\x.lnk" when the
                    ' user name is bob.
                    sPath = Replace(sPath, "\" & Environment.UserName & "\", "\All Users\")
                    bolIn = IO.File.Exists(sPath)
                    If bolIn Then
                        sPath = Lnkrder(sPath)
                        sPath = xGetPath(sPath)
                        Exit For
                    End If
                End If
            End If
        Next
        ' The server INI is expected in the folder found above, and the File.Exists check alone
        ' decides whether an entry is added.
        sPath = sPath + "\V6Server.INI"
        bolIn = IO.File.Exists(sPath)
        '企业引擎
        If bolIn Then
            ' The server name, user name and database type are read from the INI's system-database
            ' connection section, with surrounding spaces trimmed.
            sServer = Trim(xReadProFile(sPath, "系统库连接", "SERVER NAME"))
            sUID = Trim(xReadProFile(sPath, "系统库连接", "USER NAME"))
            sType = Trim(xReadProFile(sPath, "系统库连接", "TYPE"))
            ' Only the exact text "ORACLE" selects Oracle. Any other TYPE value, including a
            ' missing one, is treated as SQL Server.
            Select Case sType
                Case "ORACLE"
                    TmpilPrgType = DBExpand.eDataBaseType.eDB_Oracle
                Case Else
                    TmpilPrgType = DBExpand.eDataBaseType.eDB_SQLServer
            End Select

            iHash = New Hashtable
            iHash.Add("sName", sName)
            ' The enum is concatenated as its numeric value. For example, a SQL Server source with
            ' server "SRV" and user "U" gives "<SQL Server enum value>|SRV|U".
            iHash.Add("sPara", TmpilPrgType & "|" & sServer & "|" & sUID)
            iArr.Add(iHash)
        End If
        '远方数据引擎
        sName = xGetUninstall("远方企业引擎6.*")
        If sName <> "" Then
            sName = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", "")
            sPath = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "UninstallString", "")
            ' The config INI is looked for in the folder part of the UninstallString value.
            sPath = xGetPath(sPath) & "\V6Config.INI"
            bolIn = IO.File.Exists(sPath)
            If bolIn Then
                ' The host is found in two steps. The Default key of the [方式] section names
                ' another section, and that section's HOST key gives the server. For example,
                ' Default=NET makes the code read HOST from [NET].
                sServer = CommLib.DBExpand.xReadProFile(sPath, "方式", "Default")
                sServer = CommLib.DBExpand.xReadProFile(sPath, sServer, "HOST")

                iHash = New Hashtable
                iHash.Add("sName", sName)
                ' This entry always uses the SQL Server type and leaves the user field empty, so
                ' OnAutoSearch clears txtUID when it is chosen.
                iHash.Add("sPara", DBExpand.eDataBaseType.eDB_SQLServer & "|" & sServer & "|")
                iArr.Add(iHash)
            End If
        End If

        ' An empty list is returned when neither check found an installation.
        Return iArr
    End Function

    ''' <summary>
    ''' Applies a "type|server|user" string from OnP8Search to the form. It returns False for an
    ''' empty string or an empty type field. If the string has fewer than three fields, the error
    ''' handler returns False, but the fields already assigned keep their new values.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo errProc

        Dim arr() As String

        OnAutoSearch = False
        If StartPara = "" Then Exit Function

        ' For example, "T|SRV|U" splits into {"T","SRV","U"}. arr(0) is converted implicitly to
        ' the database-type enum on the next assignment.
        arr = StartPara.Split("|")

        If arr(0) = "" Then
            Exit Function
        End If

        mFormInfo.eDataBaseType = arr(0)
        Me.cobServer.Text = arr(1)
        Me.txtUID.Text = arr(2)

        Return True
errProc:
    End Function

    ''' <summary>
    ''' The dbname list the caller passes in is not forwarded. The base receives a new one-element
    ''' list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim arr As New ArrayList

        arr.Add(m_sFile)

        Call MyBase.OnTranTableProc(arr, v)

    End Sub

    ''' <summary>
    ''' Stops before any work if OnCheckInput fails. Otherwise it installs a single-bar progress
    ''' object, sizes its steps, runs each checked account set through GetNode, and finishes with
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then
            Exit Function
        End If

        ' pAvi must exist before the export steps run, because every On* export step checks
        ' xStoped and calls xAddStep on it.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        ' The progress bar's total step count comes from a clsProStep built for this form.
        With New p8Form.clsProStep(Me)
            pAvi.xSetProgressStep(.OnGetSetp(), 0)
        End With

        ' Each checked account leaf triggers iniTranPar and OnTranBatch in tree order, so one
        ' batch runs per account set.
        GetNode(TVItems)

        Call MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Builds a two-level tree. Each root is a database, with Text set to "code|name" and Tag set
    ''' to the database name. Its children are that database's account sets, each with Tag set to
    ''' the account's DataRow. Any error shows its description and leaves the tree as far as it had
    ''' been built.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo errProc

        Dim i As Integer
        Dim pNode As TreeNode
        Dim cNode As TreeNode

        Dim ProDB As DataTable

        Dim pAcct As DataTable
        Dim k As Integer

        Me.TVItems.Nodes.Clear()

        ' An empty or failed database list leaves the tree cleared and skips selecting a first
        ' account.
        ProDB = OnLoadDB()
        If IsNothing(ProDB) Then Exit Sub
        If ProDB.Rows.Count = 0 Then Exit Sub

        For i = 0 To ProDB.Rows.Count - 1
            ' The columns follow OnLoadDB's query: 0 is the code, 1 is the name and 2 is the
            ' database name.
            pNode = TVItems.Nodes.Add(ProDB.Rows(i)(0) & "|" & ProDB.Rows(i)(1))
            pNode.Tag = ProDB.Rows(i)(2)

            ' OnLoadAcct reads mDBName, so it is set to this row's database before each call.
            ' After the loop it still holds the last root's database.
            mDBName = ProDB.Rows(i)(2)
            pAcct = OnLoadAcct()
            ' A database with no readable account sets stays as an unexpanded root without
            ' children.
            If IsNothing(pAcct) = True OrElse pAcct.Rows.Count = 0 Then
            Else
                pAcct.TableName = "AcctData"

                For k = 0 To pAcct.Rows.Count - 1
                    ' Column 1 is the "SUBDB_CODE|SUBDB_NAME" text built in OnLoadAcct. The whole
                    ' row is kept in Tag for OnLoadTreeItem and iniTranPar.
                    cNode = pNode.Nodes.Add(pAcct.Rows(k).Item(1))
                    cNode.Tag = pAcct.Rows(k)
                Next

                pNode.Expand()
            End If

        Next

        ' Marks account sets as sitting on the first level below the roots, then lets the base
        ' select the first account node.
        iCompanyLevel = 1
        Call OnSelectFristAcct(TVItems)

        Return
errProc:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on account nodes, recognised by a DataRow tag. Database roots carry a string tag
    ''' and are ignored. A node with no tag makes GetType fail, and the error handler reports it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo errProc

        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            ' Column 0 of the account row is SUBDB_CODE, which later filters the year and period
            ' queries.
            sAcct = e.Tag.Item(0)

            m_SUBDB_CODE = sAcct
            ' The database comes from the parent root's tag, which holds the name that OnLoadDB
            ' extracted.
            mDBName = e.Parent.Tag.ToString

            ' The company name is the text after the first "|". For example, "001|Head Office"
            ' gives "Head Office", and text without "|" is used whole after trimming.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' The year range is loaded before the period list, because OnLoadPeriod queries by
            ' mFormInfo.iBegYear.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else

        End If
        Return
errProc:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Returns a table of databases, or Nothing when the server box is empty or an error occurs.
    ''' Every error is reported in a message box. An empty table also triggers a "database does not
    ''' exist" message.
    ''' </summary>
    Private Function OnLoadDB() As System.Data.DataTable
        On Error GoTo errProc

        Dim sConn As String = ""
        Dim ipara As New ArrayList
        Dim sSQL As String

        Dim res As DataTable = Nothing
        OnLoadDB = Nothing

        '240582 加入空串控制
        If cobServer.Text = "" Then
            Exit Function
        End If
        ' In account-collection style the YFWFSYS system database is queried first. Any other
        ' style goes straight to the database search.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ' bolConWithServer picks the server-name connection form. Otherwise the IP, instance
            ' and port boxes are used. The same choice recurs wherever a connection string is
            ' built in this form.
            If bolConWithServer = True Then
                sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "YFWFSYS", _
               Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "YFWFSYS", _
                   Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            ' The columns are the database-set code, the unit name, and DQK_CONNECT with the
            ' "DATABASE NAME=" prefix removed. For example, "DATABASE NAME=ACC01" becomes "ACC01",
            ' which OnLoadTree stores as the root's Tag.
            sSQL = "select DBSET_CODE,"
            sSQL = sSQL + " SQ_DWNAME,"
            sSQL = sSQL + " REPLACE(DQK_CONNECT,'DATABASE NAME=','')"
            ' On SQL Server the connection's database already is YFWFSYS. On Oracle the table is
            ' qualified with YFWFSYS as its schema.
            If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL = sSQL + " from TSYS_DBSET"
            Else
                sSQL = sSQL + " from YFWFSYS.TSYS_DBSET"
            End If
            sSQL = sSQL + " Where SQ_DWNAME<>'' "
            sSQL = sSQL + " order by 1"

            With mFormInfo.MyP8Client
                .ConnectionString = sConn
                .CommandText = sSQL
                res = .GetDataTable()
            End With
            ' If the system table lists nothing, the user is told so, and the code falls back to
            ' searching for databases by the table name TXT_SUBDB.
            If res.Rows.Count = 0 Then
                MsgBox("帐套信息不存在！", MsgBoxStyle.Critical, "")
                If bolConWithServer = True Then
                    sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                   Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                    Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                ' xSQL_FindDB returns a list whose first element is the result table.
                ipara = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "TXT_SUBDB", 0)
                res = ipara(0)
            End If
        Else
            If bolConWithServer = True Then
                sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
               Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                   Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            ipara = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "TXT_SUBDB", 0)
            res = ipara(0)
        End If

        ' The empty-result message is shown for both the system-table path and the search path.
        If res.Rows.Count = 0 Then
            Call MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return res
errProc:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns the account sets of mDBName, or Nothing when mDBName is empty, the query returns no
    ''' rows, or it fails. It also overwrites m_DataConn with a connection to that database.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo errProc

        Dim pSQL As String
        Dim pAcct As DataTable = Nothing

        OnLoadAcct = Nothing

        If mDBName = "" Then Exit Function

        If bolConWithServer = True Then
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
           Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
               Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' The columns are read by position elsewhere. Column 0 is the code (sAcct, m_SUBDB_CODE),
        ' column 1 is "code|name" (the node text), column 2 is the name, and column 3 is the
        ' database name, which iniTranPar reads back from the node's row.
        pSQL = "select distinct SUBDB_CODE"
        pSQL += ",SUBDB_CODE+'|'+SUBDB_NAME"
        pSQL += ",SUBDB_NAME "
        ' The database name is embedded as a quoted literal, with its quotes doubled by fn_SQLStr,
        ' so each row carries its own database.
        pSQL += ",'" & fn_SQLStr(mDBName) & "'"
        ' On Oracle and DB2 the table is prefixed with mDBName as its schema.
        pSQL += " from " & fn_TBName("TXT_SUBDB")
        pSQL += " Where SUBDB_CODE<>'' and SUBDB_NAME<>'' "
        pSQL += " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = m_DataConn
            .CommandText = pSQL
            pAcct = .GetDataTable()
        End With
        ' A table with zero rows is treated like a failed query, and Nothing is returned.
        If IsNothing(pAcct) = False AndAlso pAcct.Rows.Count <> 0 Then
        Else
            Exit Function
        End If
        OnLoadAcct = pAcct

        Exit Function
errProc:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Recursive walk over a tree or node collection. A leaf counts as an account when it is
    ''' checked, has no children and carries a DataRow tag. Every other node is descended into, so
    ''' checked accounts at any depth are found in display order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each pNode As TreeNode In e.Nodes
            If pNode.Checked = True AndAlso pNode.Nodes.Count = 0 AndAlso pNode.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(pNode)
            Else
                ' Unchecked account leaves also land here, where their empty Nodes collection ends
                ' the recursion.
                Call GetNode(pNode)

            End If
        Next

    End Function

    ''' <summary>
    ''' Prepares the form fields for one account export, then starts the batch. The database and
    ''' code come from the node's row, from the columns built in OnLoadAcct. mDBName must be
    ''' non-empty, otherwise no batch runs for this node.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(3)
        m_SUBDB_CODE = vAcct.Item(0)
        ' The row's name column is a first value only. When the node text contains "|", the text
        ' after it replaces it just below.
        Me.sCompanyName = vAcct.Item(2)

        If mDBName = "" Then Exit Function

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' m_DataConn is rebuilt for this node's database, because OnMyTranProc hands m_DataConn to
        ' the export client. Without this, the previous account's database would be exported.
        If bolConWithServer = True Then
            ' m_SUBDB_CODE was set above from this node's row, as OnLoadTreeItem sets it.
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
           Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
               Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If


        ' Runs the base batch for the account that was just set up.
        Call OnTranBatch()
    End Function
#End Region


#Region "私有过程"
    ''' <summary>
    ''' Form settings and the shared client: MyP8Client's connection string and command text are
    ''' overwritten before each query, so queries run one at a time.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Stays "" in this form's code, and is the only item OnTranTableProc passes to the base.
    ''' </summary>
    Dim m_sFile As String = ""         '给导入逻辑调用的sFile
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer                         '期间数
    Dim lDays As Integer                                '天数

    ''' <summary>
    ''' CurYear, BegPeriod, EndPeriod and iExportInfo take the base values when the form is built,
    ''' and OnMyTranProc refreshes them before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod               '开始期间
    Dim EndPeriod As Integer = iEndPeriod               '结束期间
    Dim m_DataBaseType As DBExpand.eDataBaseType        '数据库类型
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of project slots per account. The account, balance and voucher queries generate one
    ''' column per slot, numbered 01 to this value.
    ''' </summary>
    Dim iMaxProjectCount As Integer                     '最大核算项个数
    '----导入相关
    Dim m_sConn As String           '附账套连接字符串

    ''' <summary>
    ''' Connection to the selected account set's database, written by OnLoadAcct, OnLoadYear,
    ''' OnLoadPeriod and iniTranPar, and read by the export queries.
    ''' </summary>
    Dim m_DataConn As String        '记录操作数据库的连接串，用于在导出临时文件时使用
    Dim BegDate As String                               '会计年度开始日期
    Dim EndDate As String                               '会计年度结束日期
    Dim m_Curdbname As String                           '当前所操作的数据库
    ''' <summary>
    ''' Database holding the selected account set. It is also the schema prefix that fn_TBName adds
    ''' on Oracle and DB2.
    ''' </summary>
    Dim mDBName As String = ""                                  '当前选择数据库(子帐套编号)
    Dim sAcct As String = ""                                    '帐套编号
    ''' <summary>
    ''' Account-set code that filters every export query through SUBDB_CODE.
    ''' </summary>
    Dim m_SUBDB_CODE As String = ""
    ''' <summary>
    ''' Holds the project-type table that OnTranProject reads, with the type id in column 0 and the
    ''' type code in column 1.
    ''' </summary>
    Dim vProj As Object
    ''' <summary>
    ''' Bounds of the voucher export as "yyyy-MM-dd" text, set in OnMyTranProc.
    ''' </summary>
    Dim sBegDate As String                              '本期期初
    Dim sEndDate As String                              '本期期末

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Qualifies a table with mDBName on Oracle and DB2, and leaves it bare on other databases,
    ''' where the connection's database applies. Callers here put the alias inside sTableName, so it
    ''' passes through unchanged. For example, with mDBName "ACC01", "TZW_ACCHART a" becomes
    ''' "ACC01.TZW_ACCHART a" on Oracle.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sName As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Or mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_DB2 Then
            sName = mDBName & "." & sTableName
        Else
            sName = sTableName
        End If
        If sAliasName <> "" Then sName = sName & " " & sAliasName
        Return sName
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal. For example, O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Private Function fn_SQLStr(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' Sends the account set's first and last DATA_YEAR to the base. The base is first called with
    ''' 0,0, so an empty selection or missing data still reaches it with zeros. The function returns
    ''' False on every path.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo errProc
        Dim pSQL As String
        Dim pDate As DataTable
        Dim iStartPeriod As Integer
        Dim iEndPeriod As Integer

        Call MyBase.OnLoadYear(0, 0)
        If mDBName = "" Then Exit Function

        ' The clicked account's code becomes the account used by later queries.
        m_SUBDB_CODE = sAcct
        '选择年度
        If bolConWithServer = True Then
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
           Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
               Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' min and max over all rows of this account set give its year range in a single row. The
        ' ORDER BY has no effect on that one row.
        pSQL = "select min(DATA_YEAR),max(DATA_YEAR)"
        pSQL += " from " & fn_TBName("TXT_SUBDB")
        pSQL += " Where SUBDB_CODE='" & fn_SQLStr(sAcct) & "'"
        pSQL += " order by 1"
        With mFormInfo.MyP8Client
            .ConnectionString = m_DataConn
            .CommandText = pSQL
            pDate = .GetDataTable()
        End With

        If IsNothing(pDate) = False AndAlso pDate.Rows.Count <> 0 Then
        Else
            Call MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
            GoTo lblEnd
        End If
        ' Despite their names, these two variables hold years. Null or non-numeric values become 0
        ' through xFormat's default.
        iStartPeriod = xFormat(pDate.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        iEndPeriod = xFormat(pDate.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)

' This line is reached by falling through or by the GoTo above. On the error path the variables
' are still 0, so the base receives 0,0.
lblEnd:
        Call MyBase.OnLoadYear(iStartPeriod, iEndPeriod)

        Return False
errProc:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the periods configured for the start year of the selected account set and passes them
    ''' to the base. An empty list is passed when none are found or mDBName is empty.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo errProc
        Dim pSQL As String
        Dim pDate
        Dim arr As New ArrayList
        Dim i As Integer
        Dim iYear As Integer


        Call MyBase.OnLoadPeriod(Nothing)

        ' The period list depends on the start year that the year load left in mFormInfo.
        iYear = mFormInfo.iBegYear

        If mDBName = "" Then Exit Function

        '选择年度
        If bolConWithServer = True Then
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                        mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                        mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If


        ' Takes two characters from position 9 of the parameter name, which is the suffix after
        ' the 8-letter ACPERIOD prefix. For example, ACPERIOD03 gives "03".
        pSQL = "Select " & xSQL_SubString(mFormInfo.eDataBaseType, "ACP_PARANAME", 9, 2)
        pSQL += " from " & fn_TBName("TZW_ACSETPARA")
        ' Only ACPERIOD parameters with a non-empty value count as configured periods for this
        ' year and account set.
        pSQL += " Where ACP_PARANAME like 'ACPERIOD%'"
        pSQL += " and ACP_PARAVALUE <> ''"
        pSQL += " and DATA_YEAR=" & iYear
        pSQL += " AND SUBDB_CODE='" & fn_SQLStr(sAcct) & "'"
        pSQL += " order by 1"

        With mFormInfo.MyP8Client
            .ConnectionString = m_DataConn
            .CommandText = pSQL
            pDate = .GetDataTable()
        End With
        If IsNothing(pDate) = False AndAlso pDate.Rows.Count <> 0 Then
        Else
            Call MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo lblEnd
        End If
        ' The period suffixes are passed as strings in ascending order.
        For i = 0 To pDate.Rows.Count - 1
            arr.Add(pDate.Rows(i).Item(0))
        Next
lblEnd:
        Call MyBase.OnLoadPeriod(arr)

        Return False
errProc:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '导出主文件
    Private Function OnTranPeriod() As Boolean
        Dim mSQL As String = ""
        Dim mRes As Boolean = False
        Dim dbname As String

        '导出期间定义文件--------------------------------------------------------------
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, _
                                        12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            ' The period file is always written as 12 monthly periods of CurYear, whatever
            ' BegPeriod and EndPeriod are.
            GoTo ErrExit
        End If
        ' Each export step checks for a user stop before counting itself done on the progress bar.
        ' A stop returns False, and OnMyTranProc then skips the remaining steps.
        If pAvi.xStoped Then GoTo ErrExit
        pAvi.xAddStep()
        Return True
ErrExit:
    End Function

    '导出项目类型
    Private Function OnTranProjectType() As Boolean
        Dim mSQL As String = ""
        Dim mRes As Boolean = False
        Dim dbname As String

        ' Lists each project type id with its name for the export year and account set.
        mSQL = "select distinct SIT_SIACTYPEID"
        mSQL += ",SIT_SIACTYPENAME"
        mSQL += " From " & fn_TBName("TZW_SIACTYPE")
        mSQL += " WHERE DATA_YEAR=" & CurYear
        mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
        mSQL += " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") Then
            GoTo ErrExit
        End If
        ' A failed write or a user stop returns False, and the later export steps are then
        ' skipped.
        If pAvi.xStoped Then GoTo ErrExit
        pAvi.xAddStep()
        Return True
ErrExit:
    End Function

    '导出项目
    Private Function OnTranProject() As Boolean
        Dim i, j As Integer

        Dim mSQL As String = ""
        Dim mRes As Boolean = False
        Dim dbname As String

        ' Reads each project type's id and code setting. The code setting drives the parent-code
        ' and level expressions in the per-type query.
        mSQL = "select SIT_SIACTYPEID"
        mSQL += ",SIT_SIACTYPECODE"
        mSQL += " From " & fn_TBName("TZW_SIACTYPE")
        mSQL += " WHERE DATA_YEAR=" & CurYear
        mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
        mSQL += " Order by 1"

        ' This read uses m_DataConn directly, the same connection OnMyTranProc gave the client.
        With Me.mFormInfo.MyP8Client
            .ConnectionString = m_DataConn
            .CommandText = mSQL
            vProj = .GetDataTable
        End With

        ' j is the number of types. A non-zero count counts as True, and zero types lead to the
        ' empty-file branch.
        j = vProj.rows.count
        If j Then
            mSQL = ""

            For i = 0 To j - 1
                ' The separator goes in only from the second type on, so the combined text is
                ' "SELECT ... type1 union all SELECT ... type2 ... order by 1,2".
                If i Then mSQL += vbCrLf & " union all " & vbCrLf
                mSQL += " SELECT distinct SIO_SIACTYPEID"
                mSQL += ",SIO_SIACOBJCODE"
                mSQL += ",SIO_SIACOBJNAME"
                ' The parent code and level of each object code are computed in SQL by the helper
                ' expressions, using this type's code setting, so that rows from different types
                ' each follow their own coding.
                mSQL += "," & xGetParentCode(mFormInfo.eDataBaseType, "SIO_SIACOBJCODE", xFormat(vProj.rows(i).item(1).ToString), ",")
                mSQL += "," & xGetCodeLevel(mFormInfo.eDataBaseType, "SIO_SIACOBJCODE", xFormat(vProj.rows(i).item(1).ToString), ",")
                mSQL += ",SIO_FLOORSIGN"
                mSQL += " FROM " & fn_TBName("TZW_SIACOBJ")
                mSQL += " WHERE DATA_YEAR=" & CurYear
                mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                ' The type id is inserted as a bare number, without quotes.
                mSQL += " and SIO_SIACTYPEID = " & vProj.rows(i).item(0)
            Next
            ' One ORDER BY applies to the whole union: by type id, then by object code.
            mSQL += vbCrLf & " order by 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                    mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") Then
                GoTo ErrExit
            End If

        Else
            mSQL = ""

            ' With no project types, an empty project file is still produced.
            If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                        pAvi) Then
                GoTo ErrExit
            End If

        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") Then
            GoTo ErrExit
        End If

        If pAvi.xStoped Then GoTo ErrExit
        pAvi.xAddStep()
        Return True
ErrExit:
    End Function

    ''' <summary>
    ''' Exports the chart of accounts for the export year and account set, one row per account with
    ''' ACC_INHERITTAG '0'.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim mSQL As String = ""
        Dim mRes As Boolean = False
        Dim i As Integer

        ' iMaxProjectCount is also set in OnMyTranProc. The balance and voucher exports use it for
        ' their project columns, so it is 10 even when this step is not run.
        iMaxProjectCount = 10
        mSQL = "SELECT ACC_ACCODE"
        mSQL += ",ACC_ACNAME"
        ' The third column is the first character of the account code.
        mSQL += "," & xSQL_SubString(mFormInfo.eDataBaseType, "ACC_ACCODE", 1, 1)
        ' The direction is 1 when ACC_CRDR is '1' and -1 otherwise. The balance queries apply the
        ' same sign rule.
        mSQL += ",case when ACC_CRDR= '1' then 1 else -1 end"

        ' The first loop adds one expression that sums ten 0/1 terms, so the column counts how
        ' many project slots are set. For example, with slot 01 at 3, slot 02 at 5 and the others
        ' 0, it gives 2.
        For i = 1 To iMaxProjectCount
            mSQL += IIf(i = 1, ",", "+") & " (case when ACC_SIACTYPEID" & Format(i, "00") & " > 0 then 1 else 0 end) "
        Next

        ' The second loop adds one column per slot, holding the type id or NULL. In the same
        ' example these are 3, 5 and then eight NULLs.
        For i = 1 To iMaxProjectCount
            mSQL += ",(case when ACC_SIACTYPEID" & Format(i, "00") & " > 0 then ACC_SIACTYPEID" & Format(i, "00") & " else NULL end) "
        Next

        mSQL += " FROM " & fn_TBName("TZW_ACCHART")
        mSQL += " WHERE DATA_YEAR=" & CurYear
        mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
        mSQL += " and ACC_INHERITTAG = '0'"
        mSQL += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                mFormInfo.MyP8Client, mSQL, pAvi, False, iMaxProjectCount, "") Then
            GoTo ErrExit
        End If

        If pAvi.xStoped Then GoTo ErrExit
        pAvi.xAddStep()
        Return True
ErrExit:
    End Function

    ''' <summary>
    ''' Exports account balances in one of two layouts chosen by OnIsZZGLBal. Either one row set is
    ''' written per period with the month's debit and credit totals, or a single opening-balance set
    ''' is written at BegPeriod with extra rows per project object.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim mSQL As String = ""
        Dim mRes As Boolean = False
        Dim i, j As Integer
        Dim sRelBegDate As String = ""

        ' This first day of BegPeriod bounds the voucher sums in the project layout. The
        ' per-period loop resets it for each month.
        sRelBegDate = Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "-01"

        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) = True Then
            ' One export is written per period, each with its own cut-off date at the first day of
            ' month i.
            For i = BegPeriod To EndPeriod
                sRelBegDate = Format(CurYear, "0000") & "-" & Format(i, "00") & "-01"

                If i = BegPeriod Then
                    mSQL = " select a.ACC_ACCODE"
                    mSQL += " ," & i

                    If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                        ' The opening balance is ACC_BEGBAL plus the signed voucher movement
                        ' before the cut-off, multiplied by the account direction. For example, a
                        ' debit account with 100 at year start, prior debits of 50 and credits of
                        ' 20 gets v.fAmt 30 and a result of 130.
                        mSQL += ",a.ACC_BEGBAL + sum(nvl(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                        mSQL += ",q.ACC_BEGBAL + sum(nvl(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        ' The month's debit and credit totals are multiplied by the account
                        ' direction. For a credit-direction account both columns come out negated.
                        mSQL += ",sum(nvl(vv.fJFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fDFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fJFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fDFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                    Else
                        mSQL += ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                        mSQL += ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fJFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fDFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fJFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fDFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                    End If

                    ' Alias a is the account row with ACC_INHERITTAG '0'. Alias q is the matching
                    ' account row with ACC_FCID 0, ACC_QUID 1 and ACC_INHERITTAG '1', and its
                    ' ACC_BEGBAL supplies the quantity opening balance.
                    mSQL += " FROM " & fn_TBName("TZW_ACCHART a")
                    mSQL += " Left Join " & fn_TBName("TZW_ACCHART q")
                    mSQL += " on a.ACC_ACCODE=q.ACC_ACCODE"
                    mSQL += " and a.DATA_YEAR=q.DATA_YEAR"
                    mSQL += " and a.SUBDB_CODE=q.SUBDB_CODE"
                    mSQL += " and q.ACC_FCID=0"
                    mSQL += " and q.ACC_QUID=1"
                    mSQL += " and q.ACC_INHERITTAG = '1'"
                    mSQL += " Left Join ("
                    mSQL += " select VOU_ACCODE"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
                    mSQL += " from " & fn_TBName("TZW_VOUCHER")
                    mSQL += " WHERE DATA_YEAR=" & CurYear
                    mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                    ' v sums the signed amounts and quantities of uncanceled vouchers dated before
                    ' the cut-off, within the export year and account set.
                    mSQL += " and VOU_VOUCHDATE <  convert(datetime,'" & sRelBegDate & "')"
                    mSQL += " and VOU_CANCELED<>'1'"
                    mSQL += " Group by VOU_ACCODE"
                    mSQL += " ) v "
                    ' The prefix match makes a parent account collect its sub-accounts' vouchers.
                    ' For example, account 1001 picks up vouchers posted to 100101 and 100102.
                    mSQL += " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
                    mSQL += " Left Join ("
                    mSQL += " select VOU_ACCODE"
                    ' vv splits month i's uncanceled vouchers into separate debit ('1') and credit
                    ' ('2') totals, with the opposite side contributing 0.
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else 0 end) * VOU_AMT) fJFAmt"
                    mSQL += ",SUM((case when VOU_CRDR = '2' then 1 else 0 end) * VOU_AMT) fDFAmt"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else 0 end) * VOU_QUANTITY) fJFQty"
                    mSQL += ",SUM((case when VOU_CRDR = '2' then 1 else 0 end) * VOU_QUANTITY) fDFQty"
                    mSQL += " from " & fn_TBName("TZW_VOUCHER")
                    mSQL += " WHERE DATA_YEAR=" & CurYear
                    mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                    mSQL += " and month(VOU_VOUCHDATE) =" & i
                    mSQL += " and VOU_CANCELED<>'1'"
                    mSQL += " Group by VOU_ACCODE"
                    mSQL += " ) vv "
                    mSQL += " on vv.VOU_ACCODE like a.ACC_ACCODE+'%' "
                    mSQL += " WHERE a.DATA_YEAR=" & CurYear
                    mSQL += " AND a.SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                    mSQL += " and a.ACC_INHERITTAG = '0'"
                    ' The grouping keeps one row per account while summing over every voucher row
                    ' matched by prefix.
                    mSQL += " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"

                    ' Only the first period's export passes False in the flag before the project
                    ' count. Every later period passes True.
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                        mFormInfo.MyP8Client, mSQL, pAvi, False, 1, "") Then
                        GoTo ErrExit
                    End If

                    If pAvi.xStoped Then GoTo ErrExit
                    pAvi.xAddStep()
                Else
                    ' The same query is built for each later period, with this period's month and
                    ' cut-off date.
                    mSQL = " select a.ACC_ACCODE"
                    mSQL += " ," & i

                    If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                        mSQL += ",a.ACC_BEGBAL + sum(nvl(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                        mSQL += ",q.ACC_BEGBAL + sum(nvl(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fJFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fDFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fJFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(nvl(vv.fDFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                    Else
                        mSQL += ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                        mSQL += ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fJFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fDFAmt,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fJFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                        mSQL += ",sum(IsNull(vv.fDFQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                    End If

                    mSQL += " FROM " & fn_TBName("TZW_ACCHART a")
                    mSQL += " Left Join " & fn_TBName("TZW_ACCHART q")
                    mSQL += " on a.ACC_ACCODE=q.ACC_ACCODE"
                    mSQL += " and a.DATA_YEAR=q.DATA_YEAR"
                    mSQL += " and a.SUBDB_CODE=q.SUBDB_CODE"
                    mSQL += " and q.ACC_FCID=0"
                    mSQL += " and q.ACC_QUID=1"
                    mSQL += " and q.ACC_INHERITTAG = '1'"
                    mSQL += " Left Join ("
                    mSQL += " select VOU_ACCODE"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
                    mSQL += " from " & fn_TBName("TZW_VOUCHER")
                    mSQL += " WHERE DATA_YEAR=" & CurYear
                    mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                    mSQL += " and VOU_VOUCHDATE <  convert(datetime,'" & sRelBegDate & "')"
                    mSQL += " and VOU_CANCELED<>'1'"
                    mSQL += " Group by VOU_ACCODE"
                    mSQL += " ) v "
                    mSQL += " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
                    mSQL += " Left Join ("
                    mSQL += " select VOU_ACCODE"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else 0 end) * VOU_AMT) fJFAmt"
                    mSQL += ",SUM((case when VOU_CRDR = '2' then 1 else 0 end) * VOU_AMT) fDFAmt"
                    mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else 0 end) * VOU_QUANTITY) fJFQty"
                    mSQL += ",SUM((case when VOU_CRDR = '2' then 1 else 0 end) * VOU_QUANTITY) fDFQty"
                    mSQL += " from " & fn_TBName("TZW_VOUCHER")
                    mSQL += " WHERE DATA_YEAR=" & CurYear
                    mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                    mSQL += " and month(VOU_VOUCHDATE) =" & i

                    mSQL += " and VOU_CANCELED<>'1'"
                    mSQL += " Group by VOU_ACCODE"
                    mSQL += " ) vv "
                    mSQL += " on vv.VOU_ACCODE like a.ACC_ACCODE+'%' "
                    mSQL += " WHERE a.DATA_YEAR=" & CurYear
                    mSQL += " AND a.SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                    mSQL += " and a.ACC_INHERITTAG = '0'"
                    mSQL += " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"

                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                        mFormInfo.MyP8Client, mSQL, pAvi, True, 1, "") Then
                        GoTo ErrExit
                    End If

                    If pAvi.xStoped Then GoTo ErrExit
                    pAvi.xAddStep()
                End If
            Next
        Else
            ' The account-level part fills all project slot columns with NULL, so its rows line up
            ' with the project rows in the union.
            mSQL = " select a.ACC_ACCODE"
            For i = 1 To iMaxProjectCount
                mSQL += ",NULL"
            Next

            If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                mSQL += ",a.ACC_BEGBAL + sum(nvl(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                mSQL += ",q.ACC_BEGBAL + sum(nvl(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
            Else
                mSQL += ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                mSQL += ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
            End If

            mSQL += " FROM " & fn_TBName("TZW_ACCHART a")
            mSQL += " Left Join " & fn_TBName("TZW_ACCHART q")
            mSQL += " on a.ACC_ACCODE=q.ACC_ACCODE"
            mSQL += " and a.DATA_YEAR=q.DATA_YEAR"
            mSQL += " and a.SUBDB_CODE=q.SUBDB_CODE"
            mSQL += " and q.ACC_FCID=0"
            mSQL += " and q.ACC_QUID=1"
            mSQL += " and q.ACC_INHERITTAG = '1'"
            mSQL += " Left Join ("
            mSQL += " select VOU_ACCODE"
            mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
            mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
            mSQL += " from " & fn_TBName("TZW_VOUCHER")
            mSQL += " WHERE DATA_YEAR=" & CurYear
            mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
            mSQL += " and VOU_VOUCHDATE <  convert(datetime,'" & sRelBegDate & "')"
            mSQL += " and VOU_CANCELED<>'1'"
            mSQL += " Group by VOU_ACCODE"
            mSQL += " ) v "
            mSQL += " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
            mSQL += " WHERE a.DATA_YEAR=" & CurYear
            mSQL += " AND a.SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
            mSQL += " and a.ACC_INHERITTAG = '0'"
            mSQL += " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"

            ' One union member is added per project slot i. It covers accounts whose ACC_FLOORSIGN
            ' is 'K' and whose slot i holds a type, and gives one row per project object of that
            ' type.
            For i = 1 To iMaxProjectCount
                mSQL += vbCrLf & " union all" & vbCrLf
                mSQL += " select c.SIO_ACCODE "
                For j = 1 To iMaxProjectCount
                    If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                        ' In the slot columns, NULL means the account has no type in slot j, the
                        ' object code fills slot i, and '无' fills the account's other assigned
                        ' slots. For example, an account with slots 1 and 2 set gives, for i=1,
                        ' the object code, then '无', then eight NULLs.
                        mSQL += "," & "case when nvl(a.ACC_SIACTYPEID" & Format(j, "00") & ",0) =0 then NULL else " & IIf(j = i, "c.SIO_SIACOBJCODE", "'无'") & " end"
                    Else
                        mSQL += "," & "case when IsNull(a.ACC_SIACTYPEID" & Format(j, "00") & ",0) =0 then NULL else " & IIf(j = i, "c.SIO_SIACOBJCODE", "'无'") & " end"
                    End If


                Next
                If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    mSQL += ",c.SIO_BEGBAL + sum((case when c.SIO_CRDR='1' then 1 else -1 end) * Nvl(v.fAMT,0))"
                    mSQL += ",q.SIO_BEGBAL + sum((case when q.SIO_CRDR='1' then 1 else -1 end) * Nvl(v.fQty,0))"
                Else
                    mSQL += ",c.SIO_BEGBAL + sum((case when c.SIO_CRDR='1' then 1 else -1 end) * IsNull(v.fAMT,0))"
                    mSQL += ",q.SIO_BEGBAL + sum((case when q.SIO_CRDR='1' then 1 else -1 end) * IsNull(v.fQty,0))"
                End If

                mSQL += " FROM " & fn_TBName("TZW_ACCHART a")
                mSQL += " inner join " & fn_TBName("TZW_SIACOBJ c")
                mSQL += " on a.ACC_ACCODE = c.SIO_ACCODE "
                mSQL += " and a.DATA_YEAR=c.DATA_YEAR"
                mSQL += " and a.SUBDB_CODE=c.SUBDB_CODE"
                mSQL += " and c.SIO_INHERITTAG='0'"
                ' Objects are joined only for the type the account holds in slot i, and only rows
                ' with SIO_INHERITTAG '0'.
                mSQL += " and a.ACC_SIACTYPEID" & Format(i, "00") & " = c.SIO_SIACTYPEID"
                ' q is the object's row with FCID 0, QUID 1 and INHERITTAG '1', and it supplies
                ' the quantity opening balance, as for accounts.
                mSQL += " Left Join " & fn_TBName("TZW_SIACOBJ q")
                mSQL += " on c.SIO_ACCODE=q.SIO_ACCODE "
                mSQL += " and a.DATA_YEAR=q.DATA_YEAR"
                mSQL += " and a.SUBDB_CODE=q.SUBDB_CODE"
                mSQL += " and c.SIO_SIACOBJCODE=q.SIO_SIACOBJCODE "
                mSQL += " and c.SIO_SIACTYPEID=q.SIO_SIACTYPEID "
                mSQL += " and q.SIO_FCID=0"
                mSQL += " and q.SIO_QUID=1"
                mSQL += " and q.SIO_INHERITTAG = '1'"
                mSQL += " Left Join ("
                mSQL += " select VOU_ACCODE"
                ' Vouchers are grouped by account and by the object code in slot i, and only rows
                ' with that slot filled are taken.
                mSQL += ",VOU_SIACOBJCODE" & Format(i, "00") & " fProjCode"
                mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
                mSQL += ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
                mSQL += " from " & fn_TBName("TZW_VOUCHER")
                mSQL += " WHERE DATA_YEAR=" & CurYear
                mSQL += " AND SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                mSQL += " and VOU_VOUCHDATE < convert(datetime, '" & sRelBegDate & "')"
                mSQL += " and not VOU_SIACOBJCODE" & Format(i, "00") & " is null"
                mSQL += " and VOU_CANCELED<>'1'"
                mSQL += " Group by VOU_ACCODE,VOU_SIACOBJCODE" & Format(i, "00")
                mSQL += " ) v "
                ' Object vouchers match on the exact account code, not the prefix rule used for
                ' account rows.
                mSQL += " on v.VOU_ACCODE=c.SIO_ACCODE and v.fProjCode=c.SIO_SIACOBJCODE "
                mSQL += " WHERE a.DATA_YEAR=" & CurYear
                mSQL += " AND a.SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
                ' Accounts without slot i set are left out of that slot's union member.
                mSQL += " and a.ACC_FLOORSIGN = 'K'"
                mSQL += " and a.ACC_INHERITTAG = '0'"
                If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    mSQL += " and Nvl(a.ACC_SIACTYPEID" & Format(i, "00") & ",0) >0 "
                Else
                    mSQL += " and isnull(a.ACC_SIACTYPEID" & Format(i, "00") & ",0) >0 "
                End If

                mSQL += " group by c.SIO_ACCODE"
                For j = 1 To iMaxProjectCount
                    mSQL += ",a.ACC_SIACTYPEID" & Format(j, "00")
                Next
                mSQL += ",c.SIO_SIACOBJCODE,c.SIO_BEGBAL,q.SIO_BEGBAL"

            Next

            ' The union is sorted by account, then by each of the ten slot columns 2 to 11. The
            ' loop appends ",2,3,...,11" when iMaxProjectCount is 10.
            mSQL += vbCrLf & " order by 1"
            For i = 1 To iMaxProjectCount
                mSQL += "," & i + 1
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                mFormInfo.MyP8Client, mSQL, pAvi, False, iMaxProjectCount, "") Then
                GoTo ErrExit
            End If

            If pAvi.xStoped Then GoTo ErrExit
            pAvi.xAddStep()
        End If

        Return True
ErrExit:
    End Function

    ''' <summary>
    ''' Exports each uncanceled voucher entry dated from sBegDate to sEndDate, with one column per
    ''' project slot and separate debit and credit amount and quantity columns.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim mSQL As String = ""
        Dim mRes As Boolean = False
        Dim mCount As Integer               '导出记录数
        Dim i As Integer

        ' The business document number column is always NULL.
        mSQL = "SELECT NULL"    '业务单据号
        mSQL += ",v.VOU_VOUCHDATE"
        ' The voucher number is cut into parts by position. For example, "103000127" gives "03"
        ' from positions 2 and 3, type id "1" from position 1, and "00012" from positions 4 to 8.
        mSQL += "," & xSQL_SubString(mFormInfo.eDataBaseType, "v.VOU_VOUCHNO", 2, 2)
        ' The voucher type name is found by matching the number's first character against
        ' VCT_VOUCHTYPEID. max() keeps the subquery to a single value.
        mSQL += ",(select max(VCT_VOUCHTYPENAME) from " & fn_TBName("TZW_VOUCHTYPE") & " where VCT_VOUCHTYPEID = " & xSQL_SubString(mFormInfo.eDataBaseType, "v.VOU_VOUCHNO", 1, 1) & ")"
        mSQL += "," & xSQL_SubString(mFormInfo.eDataBaseType, "v.VOU_VOUCHNO", 4, 5)
        mSQL += ",v.VOU_ATTNUM"
        mSQL += ",v.VOU_ACCODE"

        ' The project columns follow iMaxProjectCount, which OnMyTranProc sets before any step
        ' runs.
        For i = 1 To iMaxProjectCount
            mSQL += ",v.VOU_SIACOBJCODE" & Format(i, "00")
        Next

        mSQL += ",v.VOU_EXP"
        ' VOU_CRDR '1' puts the amount in the debit column and '2' in the credit column. The
        ' unused side is 0.
        mSQL += ",case when v.VOU_CRDR='1' then v.VOU_AMT else 0 end"
        mSQL += ",case when v.VOU_CRDR='2' then v.VOU_AMT else 0 end"
        mSQL += ",case when v.VOU_CRDR='1' then v.VOU_QUANTITY else 0 end"
        mSQL += ",case when v.VOU_CRDR='2' then v.VOU_QUANTITY else 0 end"
        mSQL += ",v.VOU_PREPARED"
        mSQL += " FROM " & fn_TBName("TZW_VOUCHER v")
        mSQL += " WHERE v.DATA_YEAR=" & CurYear
        mSQL += " AND v.SUBDB_CODE='" & fn_SQLStr(m_SUBDB_CODE) & "'"
        ' Both ends are inclusive, running from the first day of BegPeriod to the last day of
        ' EndPeriod.
        mSQL += " and v.VOU_VOUCHDATE between convert(datetime,'" & sBegDate & "')" & " and convert(datetime,'" & sEndDate & "')"
        mSQL += " and v.VOU_CANCELED<>'1'"
        ' Entries are ordered by date, then voucher number, then entry number, so each voucher's
        ' lines stay together.
        mSQL += " order by v.VOU_VOUCHDATE,v.VOU_VOUCHNO,v.VOU_VOUCHENTRYNO"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                mFormInfo.MyP8Client, mSQL, pAvi, False, iMaxProjectCount, "") Then
            GoTo ErrExit
        End If

        If pAvi.xStoped Then GoTo ErrExit
        pAvi.xAddStep()
        Return True
ErrExit:

    End Function

    ''' <summary>
    ''' Runs one account set's export with the current base settings. It writes the define file and
    ''' then the selected finance files, and returns True only when every step succeeds. Any runtime
    ''' error is written to the export log and the function returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrProc

        OnMyTranProc = False

        ' The values are refreshed from the base on every run, so a year or period changed since
        ' the form was built takes effect.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 10

        ' The start is the first day of BegPeriod as "yyyy-MM-dd".
        sBegDate = Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "-01"
        ' The end is the last day of EndPeriod: the month's first day plus one month minus one
        ' day. For example, period 2 gives the last day of February, 28 or 29 depending on leap
        ' year, and period 12 gives the 31st of December.
        sEndDate = CDate(Format(CurYear, "0000") & "-" & Format(EndPeriod, "00") & "-01").AddMonths(1).AddDays(-1).Date

        ' All export queries run on the connection that iniTranPar built for the account set being
        ' exported.
        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1. For example, periods 1
        ' to 12 give 12. If it fails, no data file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                        EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' The steps run in a fixed order, and each one only if its file type was selected. A step
        ' that returns False stops the later ones, and the function returns False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function          '导出期间定义
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function      '导出项目类型
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function      '导出项目
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function      '导出科目
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function       '导出科目余额
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function       '导出凭证
            End If
        End If

        mExportClass.OnExportOK()

        Return True
ErrProc:
        Call xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Returns True when the numeric value of the file type is in the list of export file types
    ''' chosen for this run.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the folder part of a path, or "" when it contains no backslash. For example,
    ''' "C:\A\B\x.exe" gives "C:\A\B", and "C:\A\B\" has its trailing backslash dropped first and
    ''' gives "C:\A".
    ''' </summary>
    Private Function xGetPath(ByVal sPath As String) As String
        On Error Resume Next
        xGetPath = ""
        If Strings.Right(sPath, 1) = "\" Then
            sPath = Strings.Left(sPath, Len(sPath) - 1)
        End If
        If InStr(1, sPath, "\") = 0 Then
            xGetPath = ""
            Exit Function
        End If
        ' StrReverse turns the last backslash into the first one, so its position from the end
        ' sets how many characters are cut.
        xGetPath = Strings.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
    End Function

    ''' <summary>
    ''' Returns the target path of a .lnk shortcut, or "" when the file is missing or lacks the .lnk
    ''' ending. The shortcut is read through the WScript.Shell COM object, and a COM failure shows a
    ''' message box and still returns "".
    ''' </summary>
    Public Shared Function Lnkrder(ByVal LnkPath As String) As String
        Lnkrder = ""
        If (Not IO.File.Exists(LnkPath)) Or (Strings.Right(LnkPath, 4) <> ".lnk") Then Exit Function

        Dim tmpCls As Object
        Dim tmpFso As Object

        Try
            ' CreateShortcut on an existing .lnk loads it, so its TargetPath can be read.
            tmpFso = CreateObject("wscript.shell", "")
            tmpCls = tmpFso.CreateShortcut(LnkPath)

            Lnkrder = tmpCls.targetpath
        Catch ex As Exception
            CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the first Uninstall subkey name whose DisplayName matches the Like pattern, with "*"
    ''' matching any run of characters, or "" when none matches.
    ''' </summary>
    Public Function xGetUninstall(ByVal sDisplayName As String) As String
        Dim i As Long, lCount As Long
        Dim arr As Object

        xGetUninstall = ""

        arr = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")

        ' The enumeration order of the subkeys decides which match is returned when several
        ' entries fit the pattern.
        lCount = arr.Length - 1

        For i = 0 To lCount
            If CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & _
                arr(i), "DisplayName", "") Like sDisplayName Then
                xGetUninstall = arr(i)
                Exit For
            End If
        Next
    End Function


#End Region

End Class
