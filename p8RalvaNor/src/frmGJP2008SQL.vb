' Exports inventory data from an accounting database on SQL Server into export files, as a plug-in
' form built on frmP8Form. OnP8Search and OnAutoSearch locate an installation, OnLoadTree fills
' the tree with account sets read through the master database, and OnLoadTreeItem points m_sConn
' at the selected set's database and then loads its years and periods. OnTranProc walks the
' checked nodes with GetNode, and iniTranPar sets m_sConn and the company name for each one before
' calling the base batch step. OnMyTranProc, the export step, writes the define file and then each
' selected inventory file in a fixed order. Every query runs through the one client in mFormInfo
' on whatever connection was last assigned, so a node must set m_sConn before any year, period or
' export query runs, and fn_Check picks one of two column-naming schemes for each query.
Imports CommLib
Imports p8Form

Public Class frmGJP2008SQL
    Inherits frmP8Form

    ''' <summary>
    ''' Holds the form settings and the shared P8Client that every query here goes through.
    ''' OnP8Start fills in its database type and export kinds, and the load and export methods
    ''' reassign the client's ConnectionString before they run their queries.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Every export method advances it with xAddStep and
    ''' checks xStoped, so OnTranProc has to run before OnMyTranProc uses it.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Take their values from the shared iCurYear, iBegPeriod and iEndPeriod when the form is
    ''' created. OnMyTranProc reloads them before exporting, and OnLoadPeriod overwrites CurYear
    ''' with mFormInfo.iBegYear. OnTranICList reads all three when it builds its date filter.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into the DBType column of every account row and passed to the client that fn_Check
    ''' creates. OnLoadTree overwrites it from mFormInfo before it loads any rows.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

    ''' <summary>
    ''' Copy of the selected export kinds. OnMyTranProc reloads it from mArrExportInfo, and the only
    ''' kind it acts on is the inventory kind.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer

    Dim vItem As DataTable, sItemValue As String

    ''' <summary>
    ''' Connection string for the database of the selected account set. OnLoadTreeItem and
    ''' iniTranPar set it. OnLoadYear, GJP_Option and fn_Check read it, and it stays unset until one
    ''' of the two setters has run.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate As String, EndDate As String
    ''' <summary>
    ''' Database name taken from column 2 (Database) of the DataRow stored on the chosen tree node.
    ''' </summary>
    Dim mDBName As String = ""

    Public Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base is called twice, first with Nothing and then with mFormInfo once it is filled in.
    ''' Only the inventory export kind and SQL Server are offered, and the data is collected from
    ''' the database.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Inv}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim arrName As New System.Collections.ArrayList
        Dim hsSoft As New System.Collections.Hashtable
        Dim sAccessPath As String

        '首先注册表查找管家婆财务软件安装位置
        sAccessPath = ""
        ' Reads the Path value registered under the program's App Paths key in HKEY_LOCAL_MACHINE.
        sAccessPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                          "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\管家婆辉煌2008++", _
                                                          "Path", ""))

        ' Both tests are evaluated because And does not short-circuit. The result holds no entries
        ' or exactly one entry: a Hashtable with the display name under "sName" and the install
        ' folder under "sPara".
        If System.IO.Directory.Exists(sAccessPath) = True And Not sAccessPath = "" Then
            sName = "管家婆辉煌2008++"
            hsSoft.Add("sName", sName)
            hsSoft.Add("sPara", sAccessPath)
            arrName.Add(hsSoft)
        End If

        Return arrName
    End Function

    ''' <summary>
    ''' Returns True only if StartPara names a file that can be opened. In that case the server box
    ''' is filled with the local host name.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Desc
        Dim sZtCorpNum As String = ""
        Dim sZtItem As String = ""
        Dim sIP As String = ""
        Dim sPort As String = ""
        ' Opening and closing the reader is the whole check. An empty or unreadable path raises an
        ' error, On Error jumps to Err_Desc, and bOK keeps its default of False.
        Dim strReader As New IO.StreamReader(StartPara, System.Text.Encoding.Default)
        strReader.Close()
        Dim bOK As Boolean = False

        If StartPara <> "" Then
            Me.cobServer.Text = System.Net.Dns.GetHostName()
            bOK = True
        End If

Err_Desc:

        Return bOK
    End Function

    ''' <summary>
    ''' Reads the account-set catalogue table GraspcwZt through the master database and reshapes it
    ''' into the six-column AcctData table that OnLoadTree expects.
    ''' </summary>
    Function OnLoadAcct() As System.Data.DataTable
        On Error GoTo Err_Manage

        Dim mDtbData As System.Data.DataTable = New System.Data.DataTable
        Dim mRtnDtb As System.Data.DataTable = mDtbData
        Dim sConn As String
        Dim sSql As String

        ' bolConWithServer chooses the connection style. When it is True the server name comes
        ' from cobServer. Otherwise the IP, instance and port boxes are used. Both styles open
        ' master, because the catalogue is read from there.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' Query columns are 0 = order, 1 = "order|fullname", 2 = fullname and 3 = dbname. For
        ' example, order 3 with fullname "Main" gives "3|Main" in column 1.
        sSql = "select [order]"
        sSql = sSql + ",convert(varchar(50),[order])+'|'+fullname"
        sSql = sSql + ",fullname"
        sSql = sSql + ",dbname"
        sSql = sSql + " from GraspcwZt "
        sSql = sSql + " order by [order]"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mDtbData = mFormInfo.MyP8Client.GetDataTable

        ' Column positions matter elsewhere. OnLoadTree shows column 5 (DispName), and
        ' OnLoadTreeItem and iniTranPar read column 2 (Database) by index.
        Dim mData As New DataTable
        mData.TableName = "AcctData"
        mData.Columns.Add("ZtBh") '帐套编号
        mData.Columns.Add("ZtName") '帐套名称
        mData.Columns.Add("Database") '帐套物理文件
        mData.Columns.Add("ServerName")
        mData.Columns.Add("DBType")
        mData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        mData.Columns.Add("DispName") '显示名称

        ' mRtnDtb still refers to the empty, column-less table created at the start, not to the
        ' query result. This empty case therefore returns a table with no rows, and OnLoadTree
        ' adds no nodes.
        If IsNothing(mDtbData) = True OrElse mDtbData.Rows.Count = 0 Then
            ModPub.MsgBox("管家婆财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Return mRtnDtb
        End If

        Dim mi As Integer, mRow As DataRow
        For mi = 0 To mDtbData.Rows.Count - 1
            ' Rows whose order value formats to an empty string are skipped.
            If clsComm.xFormat(mDtbData.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                mRow = mData.NewRow
                mRow("ZtBh") = clsComm.xFormat(mDtbData.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0)
                mRow("ZtName") = clsComm.xFormat(mDtbData.Rows(mi)(2), clsComm.iDataFormat.iString, Nothing, 0)
                mRow("Database") = clsComm.xFormat(mDtbData.Rows(mi)(3), clsComm.iDataFormat.iString, Nothing, 0)
                mRow("ServerName") = Me.cobServer.Text
                mRow("DBType") = m_DataBaseType
                ' DispName carries the "order|fullname" text. iniTranPar later takes the part
                ' after "|" as the company name.
                mRow("DispName") = clsComm.xFormat(mDtbData.Rows(mi)(1), clsComm.iDataFormat.iString, Nothing, 0)

                mData.Rows.Add(mRow)
            End If
        Next

        Return mData
' Reached only through On Error, because the success path returns just above. It shows the error
' text and returns the empty table.
Err_Manage:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return mRtnDtb
    End Function

    ''' <summary>
    ''' Finds account sets without the catalogue table. Every user database that contains a user
    ''' table named Dlyndx counts as one account set, and the sets are numbered by their position in
    ''' the sorted list.
    ''' </summary>
    Function OnLoadAcctMore() As System.Data.DataTable
        On Error GoTo Err_Manage

        Dim mDtbData As System.Data.DataTable = Nothing
        Dim mDtbMainDB As System.Data.DataTable = Nothing
        Dim mDtbData2 As System.Data.DataTable = Nothing
        ' mDtbData is Nothing at this point, so every failure path here returns Nothing.
        ' OnLoadTree checks for that and leaves the tree empty.
        Dim mRtnDtb As System.Data.DataTable = mDtbData
        Dim sConn As String
        Dim sSql As String

        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSql = ""
        sSql = " Select name "
        sSql = sSql & " from sysdatabases "
        ' Skips the listed system and sample databases. upper() makes the name match
        ' case-insensitive.
        sSql = sSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSql = sSql & " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mDtbMainDB = mFormInfo.MyP8Client.GetDataTable

        sSql = ""
        If IsNothing(mDtbMainDB) = True OrElse mDtbMainDB.Rows.Count = 0 Then
            ModPub.MsgBox("无管家婆财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return mRtnDtb
        End If

        Dim mi As Integer
        For mi = 0 To mDtbMainDB.Rows.Count - 1
            ' Builds one SELECT per database and joins them with UNION ALL. For databases A and B
            ' the result is "select 'A' n1,'A' n2,'A' n3,'A' n4 from [A].dbo.sysobjects where name
            ' ='Dlyndx' and type ='U' Union All select 'B' ...". A database returns a row only if
            ' that table exists in it.
            If sSql <> "" Then sSql = sSql & " Union All "
            ' Single quotes are doubled inside the string literal, so O'Hara becomes 'O''Hara'.
            ' The FROM part instead doubles "]" because the name sits inside a bracketed
            ' identifier.
            sSql = sSql & " select '" & Replace(clsComm.xFormat(mDtbMainDB.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSql = sSql & ",'" & Replace(clsComm.xFormat(mDtbMainDB.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            sSql = sSql & ",'" & Replace(clsComm.xFormat(mDtbMainDB.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            sSql = sSql & ",'" & Replace(clsComm.xFormat(mDtbMainDB.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n4"
            sSql = sSql & " from [" & Replace(clsComm.xFormat(mDtbMainDB.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSql = sSql & " where name ='Dlyndx' and type ='U'"
        Next

        ' sSql cannot be empty here, because the earlier check returned when no databases were
        ' found. "order by 1" sorts the union by database name.
        If sSql <> "" Then
            sSql = sSql & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mDtbData = mFormInfo.MyP8Client.GetDataTable
        Dim mData As New DataTable
        mData.TableName = "AcctData"
        mData.Columns.Add("ZtBh") '帐套编号
        mData.Columns.Add("ZtName") '帐套名称
        mData.Columns.Add("Database") '帐套物理文件
        mData.Columns.Add("ServerName")
        mData.Columns.Add("DBType")
        mData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        mData.Columns.Add("DispName") '显示名称

        If IsNothing(mDtbData) = True OrElse mDtbData.Rows.Count = 0 Then
            ModPub.MsgBox("无管家婆财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return mRtnDtb
        End If

        Dim mRow As DataRow
        For mi = 0 To mDtbData.Rows.Count - 1
            If clsComm.xFormat(mDtbData.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                mRow = mData.NewRow
                ' The number comes from the row's position: mi = 0 gives "001" and mi = 11 gives
                ' "012". A skipped row with an empty name leaves a gap in the numbering.
                mRow("ZtBh") = Format((mi + 1), "000")
                mRow("ZtName") = clsComm.xFormat(mDtbData.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0)
                mRow("Database") = clsComm.xFormat(mDtbData.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0)
                mRow("ServerName") = Me.cobServer.Text
                mRow("DBType") = m_DataBaseType
                ' Display text is the position number and the database name, for example
                ' "001|SalesDB". iniTranPar splits on the "|".
                mRow("DispName") = Format((mi + 1), "000") & "|" & clsComm.xFormat(mDtbData.Rows(mi)(0), clsComm.iDataFormat.iString, Nothing, 0)

                mData.Rows.Add(mRow)
            End If
        Next

        Return mData
Err_Manage:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return mRtnDtb
    End Function

    ''' <summary>
    ''' Derives the selectable year range from the documents in the current database. The base is
    ''' reset with 0, 0 first and then given the first and last year found.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Disc
        Dim sSql As String = ""
        Dim mRtn As System.Data.DataTable
        Dim j, i As Integer
        Dim bOK As Boolean

        ' Treats Date as text whose first four characters are the year, so '2008-03-15' gives
        ' '2008'. Because the list is distinct and sorted, row 0 is the earliest year and the last
        ' row is the latest.
        sSql = "Select distinct  left(Date,4)"
        sSql = sSql + " from Dlyndx"
        sSql = sSql + " order by left(Date,4)"

        ' Relies on m_sConn already pointing at the account set's database, which OnLoadTreeItem
        ' sets before it calls this method.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mRtn = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mRtn) = True OrElse mRtn.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The year text is converted implicitly to Integer. A non-numeric value raises an
            ' error and goes to Err_Disc. When no rows are returned, j and i stay 0 and the base
            ' receives 0, 0.
            j = mRtn.Rows(0)(0)
            i = mRtn.Rows(mRtn.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(j, i)

        Return bOK
Err_Disc:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return bOK
    End Function

    ''' <summary>
    ''' Ignores arrPeriod and offers the twelve periods 1 to 12. It also sets CurYear to the begin
    ''' year held in mFormInfo.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim iI As Long, iJ As Long, iK As Integer
        Dim myarray As New ArrayList

        CurYear = mFormInfo.iBegYear
        iI = 1 : iJ = 12
        For iK = iI To iJ
            myarray.Add(iK)
        Next

        MyBase.OnLoadPeriod(myarray)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Disc_Local
        MyBase.OnLoadTree(Nothing)

        ' Refreshed before loading, because both loaders copy this value into each row's DBType
        ' column.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim mData As DataTable = Nothing
        ' The loader is chosen by m_eLoadType. Any other value leaves mData as Nothing, and the
        ' tree stays cleared.
        If Me.m_eLoadType = eLoadType.Acct Then
            mData = OnLoadAcct()
        ElseIf (Me.m_eLoadType = eLoadType.AcctMore) Then
            mData = OnLoadAcctMore()
        End If
        If IsNothing(mData) Then Exit Sub

        Dim myNode As TreeNode
        Dim iRow As Integer
        For iRow = 0 To mData.Rows.Count - 1
            ' Each row becomes one top-level node. Its text is column 5 (DispName), and its Tag
            ' holds the whole row, which OnLoadTreeItem and GetNode check for.
            myNode = TVItems.Nodes.Add(mData.Rows(iRow)(5))
            myNode.Tag = mData.Rows(iRow)
        Next

        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)

        Exit Sub
Err_Disc_Local:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sYear As String = ""
        ' Only nodes tagged with a DataRow are handled. For those nodes the database name,
        ' customer name and connection are set in that order.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)

            Me.txtCustName.Text = e.Text

            If bolConWithServer = True Then
                ' m_sConn must be set before OnLoadYear below, because the year query runs on
                ' m_sConn. Setting it on the shared client as well keeps later queries on the same
                ' database.
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

            Me.OnLoadYear(0, 0)
            Call Me.OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Recursive search over e.Nodes, where e can be the TreeView or a TreeNode since both expose
    ''' Nodes through late binding. Each checked leaf tagged with a DataRow is prepared and exported
    ''' through iniTranPar. Every other node is searched further, whether it is checked or not.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tnIn As TreeNode
        For Each tnIn In e.Nodes
            If tnIn.Checked = True AndAlso tnIn.Nodes.Count = 0 AndAlso tnIn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(tnIn)
            Else
                GetNode(tnIn)
            End If
        Next tnIn
    End Function

    '获取设置的转入转出数据及凭证条件等变量
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Prepares one account set for export. The company name is the text after "|", so
        ' "001|Shop A" gives "Shop A", and text without "|" is used whole after trimming.
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        ' The connection is switched before the base batch step, so every export query for this
        ' node runs against this account set's database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim mStep As clsProStep

        ' Nothing happens unless the base input check passes.
        If Not MyBase.OnCheckInput Then Exit Function

        ' The progress bar is created and handed to mFormInfo before the tree walk, because the
        ' export methods use pAvi.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        mStep = New clsProStep(Me)
        ' The total step count comes from clsProStep. The define file and each exported file each
        ' add one step.
        pAvi.xSetProgressStep(mStep.OnGetSetp, 0)

        ' Exports every checked account set in tree order. OnTranBatchOK runs once after the whole
        ' walk.
        Call GetNode(Me.TVItems)

        Me.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Returns True only after every selected file has been written and OnExportOK has run. Any
    ''' earlier Exit Function leaves the default False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bReturn As Boolean = False

        ' Reloads year, periods, export path and export kinds from the shared settings, so the
        ' export uses their current values rather than those copied when the form was created.
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bReturn = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                           EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Return False
        End If

        pAvi.xAddStep()

        ' Only the inventory group is handled. The files are produced in this fixed order, and each one
        ' only when its file type is selected.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            ' With AndAlso, a file's method runs only if its type is selected. A False result ends
            ' the method at once, so later files and OnExportOK are skipped.
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) = True AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) = True AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) = True AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) = True AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) = True AndAlso Not OnTranICBussType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) = True AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) = True AndAlso Not OnTranICList() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) = True AndAlso Not OnTranIC_Buy() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) = True AndAlso Not OnTranIC_Sale() Then Exit Function
        End If

        Call mExportClass.OnExportOK()
        bReturn = True
        Return bReturn
    End Function

    ''' <summary>
    ''' Exports item categories, meaning ptype rows that have children (son count &gt; 0), a level
    ''' above 0 and deleted = 0.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        ' fn_Check picks the schema. When the column ptypeId exists, prefixed names such as
        ' pFULLNAME and psonnum are used. Otherwise the query uses typeId, FULLNAME and sonnum.
        If fn_Check("ptype", "ptypeId") Then
            sSql = "SELECT distinct t.ptypeId, t.pFULLNAME"
            ' The last column is 0 when some other category has this one as its parId, and 1
            ' otherwise. For example, level-1 category A that contains sub-category B gets 0, and
            ' B gets 1 if no category lies under it.
            sSql = sSql & ", t.parent, t.leveal, (SELECT case when COUNT(*) > 0 then 0 else 1 end "
            sSql = sSql & " FROM (SELECT DISTINCT parId From ptype WHERE psonnum > 0 AND leveal > 0 AND deleted =0) p "
            sSql = sSql & " WHERE t.ptypeId = p.parId)"
            ' Level-1 categories get an empty parent, and deeper categories keep their parId.
            sSql = sSql & " FROM ( SELECT ptypeId,case when leveal = 1 then ''else parId end as parent,pFULLNAME,leveal "
            sSql = sSql & " From ptype WHERE psonnum > 0 AND leveal > 0 AND deleted =0) t "
        Else
            sSql = "SELECT distinct t.typeId, t.FULLNAME"
            sSql = sSql & ", t.parent, t.leveal, (SELECT case when COUNT(*) > 0 then 0 else 1 end "
            sSql = sSql & " FROM (SELECT DISTINCT parId From ptype WHERE sonnum > 0 AND leveal > 0 AND deleted =0) p "
            sSql = sSql & " WHERE t.typeId = p.parId)"
            sSql = sSql & " FROM ( SELECT typeId,case when leveal = 1 then ''else parId end as parent,FULLNAME,leveal "
            sSql = sSql & " From ptype WHERE sonnum > 0 AND leveal > 0 AND deleted =0) t "
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        ' A stop request returns False even though the file call succeeded, and OnMyTranProc then
        ' ends without exporting the rest.
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICCate = True
    End Function


    ''' <summary>
    ''' No query is used here. This file type is written empty through xExportZeroFile and still
    ''' counts one progress step.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim sSql As String = ""

        sSql = " "

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, pAvi) Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICType = True
    End Function

    ''' <summary>
    ''' Exports items, meaning ptype rows with no children (son count 0) that are not deleted,
    ''' sorted by id.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        If fn_Check("ptype", "ptypeId") Then
            sSql = "SELECT distinct ptypeId"
            sSql = sSql & ",pFULLNAME"
            sSql = sSql & ",ParId "
            ' The constant '' and the two zeros keep the following columns at fixed positions in
            ' each exported row.
            sSql = sSql & ",''"
            sSql = sSql & ",Standard"
            sSql = sSql & ",Unit1"
            sSql = sSql & ",0"
            sSql = sSql & ",0"
            sSql = sSql & ",recPrice"
            ' Maps costmode 0, 1 and 2 to 3, 4 and 5. Any other value, including NULL, gives 6.
            sSql = sSql & ",case costmode when 0 then 3 when 1 then 4 when 2 then 5 else 6 end  "
            sSql = sSql & " FROM ptype "
            sSql = sSql & " where psonnum=0 and deleted=0"
            sSql = sSql & " Order by ptypeId"
        Else
            sSql = "SELECT distinct typeId"
            sSql = sSql & ",FULLNAME"
            sSql = sSql & ",ParId "
            sSql = sSql & ",''"
            sSql = sSql & ",Standard"
            sSql = sSql & ",Unit1"
            sSql = sSql & ",0"
            sSql = sSql & ",0"
            sSql = sSql & ",recPrice"
            sSql = sSql & ",case costmode when 0 then 3 when 1 then 4 when 2 then 5 else 6 end  "
            sSql = sSql & " FROM ptype "
            sSql = sSql & " where sonnum=0 and deleted=0"
            sSql = sSql & " Order by typeId"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports the leaf, non-deleted rows of Stock, sorted by id.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        ' The Stock column names follow the result of the same ptype check, not a check on Stock
        ' itself.
        If fn_Check("ptype", "ptypeId") Then
            sSql = "SELECT distinct ktypeId, "
            sSql = sSql & "kFullName"
            sSql = sSql & " FROM Stock"
            sSql = sSql & " where ksonnum=0 and deleted=0"
            sSql = sSql & " Order by ktypeId "
        Else
            sSql = "SELECT distinct typeId, "
            sSql = sSql & " FullName"
            sSql = sSql & " FROM Stock"
            sSql = sSql & " where sonnum=0 and deleted=0"
            sSql = sSql & " Order by typeId "
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports document types, meaning the leaf, non-deleted rows of Vchtype.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean '单据定义

        Dim sSql As String = ""
        Dim bOK As Boolean = False

        If fn_Check("ptype", "ptypeId") Then
            sSql = "SELECT distinct vchtype, vname"
            ' Classifies document types into three codes. Types 34, 6 and 143 get 0, types 11, 45
            ' and 142 get 1, and every other type gets 2.
            sSql = sSql & ",case vchtype when 34 then 0 when 6 then 0 when 143 then 0 when 11 then 1 when  45 then 1 when 142 then 1 else 2 end "
            sSql = sSql & " FROM Vchtype "
            sSql = sSql & " Where vsonnum = 0 And deleted = 0 "
            sSql = sSql & " Order by vchtype "
        Else
            sSql = "SELECT distinct vchtype, name"
            sSql = sSql & ",case vchtype when 34 then 0 when 6 then 0 when 143 then 0 when 11 then 1 when  45 then 1 when 142 then 1 else 2 end "
            sSql = sSql & " FROM Vchtype "
            sSql = sSql & " Where sonnum = 0 And deleted = 0 "
            sSql = sSql & " Order by vchtype "
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' Passes an empty query for the balance file, so the content written is whatever
    ''' xExport_ToFile produces for an empty query.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        sSql = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICBal = True
    End Function


    ''' <summary>
    ''' Exports document lines for the chosen year and periods. Six UNION ALL branches join the
    ''' posted headers in Dlyndx (draft = 2) and the headers in DlyndxOrder, which have no draft
    ''' filter, with each of DlyBuy, DlySale and DlyOther.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        If fn_Check("ptype", "ptypeId") Then
            ' Every branch returns the same 15 columns: a null, type, number, date, header store,
            ' line store, partner name, item id, price, quantity, total, two zeros, summary and
            ' employee name.
            sSql = " SELECT distinct null"
            sSql = sSql & ",Dlyndx.VchType  as VchType"
            sSql = sSql & ",Dlyndx.Number  as Number"
            sSql = sSql & ",Dlyndx.[Date]  as [Date]"
            sSql = sSql & ",Dlyndx.ktypeid"
            sSql = sSql & ",DlyBuy.ktypeid"
            sSql = sSql & ",btype.bFULLNAME"
            sSql = sSql & ",DlyBuy.PtypeId"
            sSql = sSql & ",DlyBuy.price"
            sSql = sSql & ",DlyBuy.Qty"
            sSql = sSql & ",DlyBuy.total"
            sSql = sSql & ",0"
            sSql = sSql & ",0"
            sSql = sSql & ",Dlyndx.summary"
            sSql = sSql & ",employee.eFULLNAME"
            sSql = sSql & " FROM Dlyndx "
            ' Lines are matched to their header on Vchcode together with both store ids ktypeid
            ' and ktypeid2. A line whose store ids differ from its header's drops out.
            sSql = sSql & " inner JOIN  DlyBuy ON Dlyndx.Vchcode = DlyBuy.Vchcode AND"
            sSql = sSql & " Dlyndx.ktypeid = DlyBuy.ktypeid AND"
            sSql = sSql & " Dlyndx.ktypeid2 = DlyBuy.ktypeid2 "
            ' These inner joins also drop any document whose btypeid or InputNo has no matching
            ' btype or employee row.
            sSql = sSql & " inner JOIN btype ON Dlyndx.btypeid = btype.btypeId  "
            sSql = sSql & " inner JOIN employee ON Dlyndx.InputNo = employee.etypeId"
            ' Month and year are read from the Date text. Periods 3 to 5 become BETWEEN '03' AND
            ' '05'. The "00" padding is needed because text comparison would place '10' before
            ' '9'.
            sSql = sSql + " WHERE (substring(Dlyndx.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and Dlyndx.draft=2 and left(Dlyndx.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",Dlyndx.VchType  as VchType"
            sSql = sSql + ",Dlyndx.Number  as Number"
            sSql = sSql + ",Dlyndx.[Date]  as [Date]"
            sSql = sSql + ",Dlyndx.ktypeid"
            sSql = sSql + ",DlySale.ktypeid"
            sSql = sSql + ",btype.bFullName"
            sSql = sSql + ",DlySale.PtypeId"
            sSql = sSql + ",DlySale.price"
            ' Quantity and total are made positive with abs() for the sale and other branches. The
            ' buy branches keep their sign.
            sSql = sSql + ",abs(DlySale.Qty)"
            sSql = sSql + ",abs(DlySale.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",Dlyndx.summary"
            sSql = sSql + ",employee.eFullName"
            sSql = sSql + " FROM Dlyndx "
            sSql = sSql + " inner JOIN  DlySale ON Dlyndx.Vchcode = DlySale.Vchcode AND"
            sSql = sSql + " Dlyndx.ktypeid = DlySale.ktypeid AND"
            sSql = sSql + " Dlyndx.ktypeid2 = DlySale.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON Dlyndx.btypeid = btype.btypeId  "
            sSql = sSql + " inner JOIN employee ON Dlyndx.InputNo = employee.etypeId"
            sSql = sSql + " WHERE (substring(Dlyndx.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and Dlyndx.draft=2 and left(Dlyndx.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",Dlyndx.VchType  as VchType"
            sSql = sSql + ",Dlyndx.Number  as Number"
            sSql = sSql + ",Dlyndx.[Date]  as [Date]"
            sSql = sSql + ",Dlyndx.ktypeid"
            sSql = sSql + ",DlyOther.ktypeid"
            sSql = sSql + ",btype.bFullName"
            sSql = sSql + ",DlyOther.PtypeId"
            sSql = sSql + ",DlyOther.price"
            sSql = sSql + ",abs(DlyOther.Qty)"
            sSql = sSql + ",abs(DlyOther.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",Dlyndx.summary"
            sSql = sSql + ",employee.eFullName"
            sSql = sSql + " FROM Dlyndx "
            sSql = sSql + " inner JOIN  DlyOther ON Dlyndx.Vchcode = DlyOther.Vchcode AND"
            sSql = sSql + " Dlyndx.ktypeid = DlyOther.ktypeid AND"
            sSql = sSql + " Dlyndx.ktypeid2 = DlyOther.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON Dlyndx.btypeid = btype.btypeId  "
            sSql = sSql + " inner JOIN employee ON Dlyndx.InputNo = employee.etypeId"
            sSql = sSql + " WHERE (substring(Dlyndx.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and Dlyndx.draft=2 and left(Dlyndx.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            ' The three DlyndxOrder branches filter only on year and month, with no draft
            ' condition.
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",DlyndxOrder.VchType  as VchType"
            sSql = sSql + ",DlyndxOrder.Number  as Number"
            sSql = sSql + ",DlyndxOrder.[Date]  as [Date]"
            sSql = sSql + ",DlyndxOrder.ktypeid"
            sSql = sSql + ",DlyBuy.ktypeid"
            sSql = sSql + ",btype.bFullName"
            sSql = sSql + ",DlyBuy.PtypeId"
            sSql = sSql + ",DlyBuy.price"
            sSql = sSql + ",DlyBuy.Qty"
            sSql = sSql + ",DlyBuy.total"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",DlyndxOrder.summary"
            sSql = sSql + ",employee.eFullName"
            sSql = sSql + " FROM DlyndxOrder "
            sSql = sSql + " inner JOIN  DlyBuy ON DlyndxOrder.Vchcode = DlyBuy.Vchcode AND"
            sSql = sSql + " DlyndxOrder.ktypeid = DlyBuy.ktypeid AND"
            sSql = sSql + " DlyndxOrder.ktypeid2 = DlyBuy.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON DlyndxOrder.btypeid = btype.btypeId  "
            sSql = sSql + " inner JOIN employee ON DlyndxOrder.InputNo = employee.etypeId"
            sSql = sSql + " WHERE (substring(DlyndxOrder.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and left(DlyndxOrder.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",DlyndxOrder.VchType as VchType"
            sSql = sSql + ",DlyndxOrder.Number  as Number"
            sSql = sSql + ",DlyndxOrder.[Date]  as [Date]"
            sSql = sSql + ",DlyndxOrder.ktypeid"
            sSql = sSql + ",DlySale.ktypeid"
            sSql = sSql + ",btype.bFullName"
            sSql = sSql + ",DlySale.PtypeId"
            sSql = sSql + ",DlySale.price"
            sSql = sSql + ",abs(DlySale.Qty)"
            sSql = sSql + ",abs(DlySale.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",DlyndxOrder.summary"
            sSql = sSql + ",employee.eFullName"
            sSql = sSql + " FROM DlyndxOrder "
            sSql = sSql + " inner JOIN  DlySale ON DlyndxOrder.Vchcode = DlySale.Vchcode AND"
            sSql = sSql + " DlyndxOrder.ktypeid = DlySale.ktypeid AND"
            sSql = sSql + " DlyndxOrder.ktypeid2 = DlySale.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON DlyndxOrder.btypeid = btype.btypeId  "
            sSql = sSql + " inner JOIN employee ON DlyndxOrder.InputNo = employee.etypeId"
            sSql = sSql + " WHERE (substring(DlyndxOrder.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "')  and left(DlyndxOrder.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",DlyndxOrder.VchType as VchType"
            sSql = sSql + ",DlyndxOrder.Number as Number"
            sSql = sSql + ",DlyndxOrder.[Date] as [Date]"
            sSql = sSql + ",DlyndxOrder.ktypeid"
            sSql = sSql + ",DlyOther.ktypeid"
            sSql = sSql + ",btype.bFullName"
            sSql = sSql + ",DlyOther.PtypeId"
            sSql = sSql + ",DlyOther.price"
            sSql = sSql + ",abs(DlyOther.Qty)"
            sSql = sSql + ",abs(DlyOther.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",DlyndxOrder.summary"
            sSql = sSql + ",employee.eFullName"
            sSql = sSql + " FROM DlyndxOrder "
            sSql = sSql + " inner JOIN  DlyOther ON DlyndxOrder.Vchcode = DlyOther.Vchcode AND"
            sSql = sSql + " DlyndxOrder.ktypeid = DlyOther.ktypeid AND"
            sSql = sSql + " DlyndxOrder.ktypeid2 = DlyOther.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON DlyndxOrder.btypeid = btype.btypeId  "
            sSql = sSql + " inner JOIN employee ON DlyndxOrder.InputNo = employee.etypeId"
            sSql = sSql + " WHERE (substring(DlyndxOrder.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and left(DlyndxOrder.Date,4)='" & CurYear & "'"
            ' This ORDER BY sorts the whole union. It can use the aliases VchType, Number and Date
            ' because the first branch defines them.
            sSql = sSql + " ORDER BY VchType, Number,[Date]"
        Else
            ' The same six branches, written for the scheme without prefixes. Names become
            ' FULLNAME, and the joins use btype.typeId and employee.typeId.
            sSql = " SELECT distinct null"
            sSql = sSql & ",Dlyndx.VchType  as VchType"
            sSql = sSql & ",Dlyndx.Number  as Number"
            sSql = sSql & ",Dlyndx.[Date]  as [Date]"
            sSql = sSql & ",Dlyndx.ktypeid"
            sSql = sSql & ",DlyBuy.ktypeid"
            sSql = sSql & ",btype.FULLNAME"
            sSql = sSql & ",DlyBuy.PtypeId"
            sSql = sSql & ",DlyBuy.price"
            sSql = sSql & ",DlyBuy.Qty"
            sSql = sSql & ",DlyBuy.total"
            sSql = sSql & ",0"
            sSql = sSql & ",0"
            sSql = sSql & ",Dlyndx.summary"
            sSql = sSql & ",employee.FULLNAME"
            sSql = sSql & " FROM Dlyndx "
            sSql = sSql & " inner JOIN  DlyBuy ON Dlyndx.Vchcode = DlyBuy.Vchcode AND"
            sSql = sSql & " Dlyndx.ktypeid = DlyBuy.ktypeid AND"
            sSql = sSql & " Dlyndx.ktypeid2 = DlyBuy.ktypeid2 "
            sSql = sSql & " inner JOIN btype ON Dlyndx.btypeid = btype.typeId  "
            sSql = sSql & " inner JOIN employee ON Dlyndx.InputNo = employee.typeId"
            sSql = sSql + " WHERE (substring(Dlyndx.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and Dlyndx.draft=2 and left(Dlyndx.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",Dlyndx.VchType  as VchType"
            sSql = sSql + ",Dlyndx.Number  as Number"
            sSql = sSql + ",Dlyndx.[Date]  as [Date]"
            sSql = sSql + ",Dlyndx.ktypeid"
            sSql = sSql + ",DlySale.ktypeid"
            sSql = sSql + ",btype.FullName"
            sSql = sSql + ",DlySale.PtypeId"
            sSql = sSql + ",DlySale.price"
            sSql = sSql + ",abs(DlySale.Qty)"
            sSql = sSql + ",abs(DlySale.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",Dlyndx.summary"
            sSql = sSql + ",employee.FullName"
            sSql = sSql + " FROM Dlyndx "
            sSql = sSql + " inner JOIN  DlySale ON Dlyndx.Vchcode = DlySale.Vchcode AND"
            sSql = sSql + " Dlyndx.ktypeid = DlySale.ktypeid AND"
            sSql = sSql + " Dlyndx.ktypeid2 = DlySale.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON Dlyndx.btypeid = btype.typeId  "
            sSql = sSql + " inner JOIN employee ON Dlyndx.InputNo = employee.typeId"
            sSql = sSql + " WHERE (substring(Dlyndx.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and Dlyndx.draft=2 and left(Dlyndx.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",Dlyndx.VchType  as VchType"
            sSql = sSql + ",Dlyndx.Number  as Number"
            sSql = sSql + ",Dlyndx.[Date]  as [Date]"
            sSql = sSql + ",Dlyndx.ktypeid"
            sSql = sSql + ",DlyOther.ktypeid"
            sSql = sSql + ",btype.FullName"
            sSql = sSql + ",DlyOther.PtypeId"
            sSql = sSql + ",DlyOther.price"
            sSql = sSql + ",abs(DlyOther.Qty)"
            sSql = sSql + ",abs(DlyOther.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",Dlyndx.summary"
            sSql = sSql + ",employee.FullName"
            sSql = sSql + " FROM Dlyndx "
            sSql = sSql + " inner JOIN  DlyOther ON Dlyndx.Vchcode = DlyOther.Vchcode AND"
            sSql = sSql + " Dlyndx.ktypeid = DlyOther.ktypeid AND"
            sSql = sSql + " Dlyndx.ktypeid2 = DlyOther.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON Dlyndx.btypeid = btype.typeId  "
            sSql = sSql + " inner JOIN employee ON Dlyndx.InputNo = employee.typeId"
            sSql = sSql + " WHERE (substring(Dlyndx.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and Dlyndx.draft=2 and left(Dlyndx.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",DlyndxOrder.VchType  as VchType"
            sSql = sSql + ",DlyndxOrder.Number  as Number"
            sSql = sSql + ",DlyndxOrder.[Date]  as [Date]"
            sSql = sSql + ",DlyndxOrder.ktypeid"
            sSql = sSql + ",DlyBuy.ktypeid"
            sSql = sSql + ",btype.FullName"
            sSql = sSql + ",DlyBuy.PtypeId"
            sSql = sSql + ",DlyBuy.price"
            sSql = sSql + ",DlyBuy.Qty"
            sSql = sSql + ",DlyBuy.total"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",DlyndxOrder.summary"
            sSql = sSql + ",employee.FullName"
            sSql = sSql + " FROM DlyndxOrder "
            sSql = sSql + " inner JOIN  DlyBuy ON DlyndxOrder.Vchcode = DlyBuy.Vchcode AND"
            sSql = sSql + " DlyndxOrder.ktypeid = DlyBuy.ktypeid AND"
            sSql = sSql + " DlyndxOrder.ktypeid2 = DlyBuy.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON DlyndxOrder.btypeid = btype.typeId  "
            sSql = sSql + " inner JOIN employee ON DlyndxOrder.InputNo = employee.typeId"
            sSql = sSql + " WHERE (substring(DlyndxOrder.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and left(DlyndxOrder.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",DlyndxOrder.VchType as VchType"
            sSql = sSql + ",DlyndxOrder.Number  as Number"
            sSql = sSql + ",DlyndxOrder.[Date]  as [Date]"
            sSql = sSql + ",DlyndxOrder.ktypeid"
            sSql = sSql + ",DlySale.ktypeid"
            sSql = sSql + ",btype.FullName"
            sSql = sSql + ",DlySale.PtypeId"
            sSql = sSql + ",DlySale.price"
            sSql = sSql + ",abs(DlySale.Qty)"
            sSql = sSql + ",abs(DlySale.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",DlyndxOrder.summary"
            sSql = sSql + ",employee.FullName"
            sSql = sSql + " FROM DlyndxOrder "
            sSql = sSql + " inner JOIN  DlySale ON DlyndxOrder.Vchcode = DlySale.Vchcode AND"
            sSql = sSql + " DlyndxOrder.ktypeid = DlySale.ktypeid AND"
            sSql = sSql + " DlyndxOrder.ktypeid2 = DlySale.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON DlyndxOrder.btypeid = btype.typeId  "
            sSql = sSql + " inner JOIN employee ON DlyndxOrder.InputNo = employee.typeId"
            sSql = sSql + " WHERE (substring(DlyndxOrder.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "')  and left(DlyndxOrder.Date,4)='" & CurYear & "'"
            sSql = sSql + " union all"
            sSql = sSql + " SELECT distinct null"
            sSql = sSql + ",DlyndxOrder.VchType as VchType"
            sSql = sSql + ",DlyndxOrder.Number as Number"
            sSql = sSql + ",DlyndxOrder.[Date] as [Date]"
            sSql = sSql + ",DlyndxOrder.ktypeid"
            sSql = sSql + ",DlyOther.ktypeid"
            sSql = sSql + ",btype.FullName"
            sSql = sSql + ",DlyOther.PtypeId"
            sSql = sSql + ",DlyOther.price"
            sSql = sSql + ",abs(DlyOther.Qty)"
            sSql = sSql + ",abs(DlyOther.total)"
            sSql = sSql + ",0"
            sSql = sSql + ",0"
            sSql = sSql + ",DlyndxOrder.summary"
            sSql = sSql + ",employee.FullName"
            sSql = sSql + " FROM DlyndxOrder "
            sSql = sSql + " inner JOIN  DlyOther ON DlyndxOrder.Vchcode = DlyOther.Vchcode AND"
            sSql = sSql + " DlyndxOrder.ktypeid = DlyOther.ktypeid AND"
            sSql = sSql + " DlyndxOrder.ktypeid2 = DlyOther.ktypeid2 "
            sSql = sSql + " inner JOIN btype ON DlyndxOrder.btypeid = btype.typeId  "
            sSql = sSql + " inner JOIN employee ON DlyndxOrder.InputNo = employee.typeId"
            sSql = sSql + " WHERE (substring(DlyndxOrder.[Date],6,2) BETWEEN '" & Format(BegPeriod, "00") & "' AND '" & Format(EndPeriod, "00") & "') and left(DlyndxOrder.Date,4)='" & CurYear & "'"
            sSql = sSql + " ORDER BY VchType, Number,[Date]"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranICList = True
    End Function

    ''' <summary>
    ''' Passes an empty query for the purchase file, so the content comes entirely from
    ''' xExport_ToFile.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        sSql = ""

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' Passes an empty query for the sales file in the same way as the purchase file.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim sSql As String = ""
        Dim bOK As Boolean = False

        sSql = ""

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Return False

        pAvi.xAddStep()
        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type, taken with Val, is in the list of selected
    ''' export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '得到系统选项设置
    Private Function GJP_Option(ByVal sKey As String, Optional ByVal bIS_CW_Option As Boolean = True) As String
        ' Returns the SubValue stored under sKey in the option table. A missing key gives a
        ' message and the empty string, and an error gives a silent return.
        On Error GoTo Err_Manage

        Dim sSql As String = ""
        GJP_Option = ""
        Dim mRtn As System.Data.DataTable

        sSql = "select SubValue "
        ' bIS_CW_Option selects T_GBL_SysDataCW when True and T_GBL_Sysdata when False. The key's
        ' single quotes are doubled before it goes into the literal.
        sSql = sSql & " from " & IIf(bIS_CW_Option, "T_GBL_SysDataCW", "T_GBL_Sysdata")
        sSql = sSql & " where SubName = '" & Replace(sKey, "'", "''") & "'"

        ' Sets the shared client back to m_sConn, which leaves that client on the account set's
        ' database after the call.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mRtn = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(mRtn) = True OrElse mRtn.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        Else
            GJP_Option = clsComm.xFormat(mRtn.Rows(0)(0), clsComm.iDataFormat.iString, Nothing, 0)
        End If

        Exit Function
' An error returns whatever GJP_Option held at that point, which is normally the empty string
' assigned at the start.
Err_Manage:

    End Function

    ''' <summary>
    ''' Tells the two column-naming schemes apart by running a bare SELECT of sField from sTable.
    ''' The result is True only when Exec returns an empty string.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err_Manage
        ' A separate client is used, so the command text on mFormInfo.MyP8Client is left alone. It
        ' uses m_sConn, so an account set must already be selected.
        Dim rs As New CommLib.P8Client(m_DataBaseType)
        fn_Check = False
        '检查是否有名为“表单编号”或“类型编号”的列
        Dim Sql As String
        ' The table and field names are put into the SQL unquoted. Every call here passes the
        ' fixed names "ptype" and "ptypeId".
        Sql = " select " & sField & " from " & sTable
        rs.ConnectionString = Me.m_sConn
        rs.CommandText = Sql
        Return (rs.Exec = "")
' Any error, for example a missing column, lands here and returns the False set at the start.
Err_Manage:
    End Function

End Class
