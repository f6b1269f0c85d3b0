' Finds an installed accounting program's data, lists its account sets and exports a chosen range
' of each set's finance data to files. OnP8Search reads the program's uninstall registry entry,
' and OnAutoSearch looks for snact.mdb in its folder. OnLoadTree then lists sets, either from that
' Access file or from the SQL Server databases found on the server, and tags each tree node with
' its DataRow. Choosing a node sets vAcct and loads its years and periods. OnTranProc prepares
' each checked set for the base class's batch, and OnMyTranProc writes the main file and then
' periods, project types, projects, accounts, balances and vouchers in that order. All queries
' share mFormInfo.MyP8Client and the connection string m_sConn, which several of these methods
' rebuild for the set they work on.
Imports System.IO
Imports CommLib.clsComm
Imports CommLib
Public Class frmTYAcc
    ''' <summary>
    ''' Holds the form's settings for the base class and the P8Client through which every query here
    ''' runs, except those in GetSQLValues.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the Access file last listed by OnLoadDataFile. OnLoadYear and OnTranTableProc read
    ''' it, so it stays empty until a file has been loaded.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the current set, taken from a tree node's Tag. Column 0 is the set id (the database
    ''' name for SQL Server) and column 1 the display text.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew by OnTranProc for each run and advanced by each export step. Every step checks
    ''' its xStoped flag and ends early when it is set.
    ''' </summary>
    Dim pAvi As clsProgress
    ''' <summary>
    ''' Number of periods exported, EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
    ''' </summary>
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These start from the shared selection values and are copied from them again at the start of
    ''' each OnMyTranProc, so the export queries use the selection current when the export runs.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod '北京通用选择的年份和月份
    ''' <summary>
    ''' Chooses between the Access and SQL Server forms of connection and SQL. It is refreshed from
    ''' mFormInfo in OnLoadTree and OnMyTranProc.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 for each export and passed as the count argument of the account, balance and
    ''' voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' One connection string shared by the loading and export methods, so whichever method ran last
    ''' decides the database. OnLoadAcct leaves it on master until OnLoadYear or OnTranProc points
    ''' it at a set.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate As String
    Dim EndDate As String

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub


    ''' <summary>
    ''' Calls the base start twice: first with Nothing, then with the settings filled in below. The
    ''' base thus gets finance-only, local-file collection from Access or SQL Server, with Access
    ''' preselected.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_SQLServer}

        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
        ' Kept in step with the form setting, since OnLoadTree and the query builders branch on
        ' m_DataBaseType.
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list when the registry value is missing or empty. Otherwise it returns one
    ''' Hashtable holding sName, the display name, and sPara, the path that xGetUninstallPath
    ''' derives from that name with "-f".
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim tempHashtable As New Hashtable '返回的账套信息
        Dim tempArrayList As New ArrayList '返回的账套数组
        Dim sStartPara As String = ""
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\北京通用财务", "DisplayName", "")
        If sName <> "" Then
            sStartPara = clsComm.xGetUninstallPath(sName, "-f")
            tempHashtable.Add("sName", sName)
            tempHashtable.Add("sPara", sStartPara)
            tempArrayList.Add(tempHashtable)
        End If
        Return tempArrayList
    End Function


    ''' <summary>
    ''' Turns a folder into the path of its snact.mdb and records it only if the file exists;
    ''' "D:\Data" and "D:\Data\" both give "D:\Data\snact.mdb". An empty parameter, a missing file
    ''' or an error before the flag is set gives False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrM
        Dim bolAutoResult As Boolean = False
        Dim sFile As String = StartPara
        If StartPara <> "" Then
            If Strings.Right(sFile, 1) <> "\" Then sFile = sFile & "\"
            sFile = sFile & "snact.mdb"
            If System.IO.File.Exists(sFile) = True Then
                mFormInfo.mAcctFile = sFile
                cobServer.Text = sFile
                bolAutoResult = True
            End If
        End If
ErrM:
        Return bolAutoResult
    End Function

    ''' <summary>
    ''' Ignores the list it receives and passes the base a list holding only the loaded Access file
    ''' path.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim aryListTable As New ArrayList
        aryListTable.Add(m_sFile)
        MyBase.OnTranTableProc(aryListTable, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' Exiting here returns the default False without creating a progress bar.
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        '设置进度条
        Dim vStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then '只有选中账套才需要导入
                ' The row that OnLoadTree tagged for this set. Its column 0 names the database
                ' used in the connection strings below.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' OnMyTranProc connects through m_sConn, so it is built for this set's database as
                ' OnLoadYear builds it. An Access file holds every set, and its connection stays.
                If mFormInfo.eDataBaseType <> DBExpand.eDataBaseType.eDB_Access Then
                    If bolConWithServer = True Then
                        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(0), cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                    Else
                        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(0), txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                    End If
                End If
                ' A SQL Server set is shown as "<database>|<company>": the company is the text after "|".
                sCompanyName = Mid(vAcct(1), InStr(vAcct(1), "|") + 1) '实际帐套描述
                ' Runs the base batch once per checked set, after vAcct, m_sConn and sCompanyName
                ' have been set for that set.
                MyBase.OnTranBatch()
            End If
        Next
        ' Reached once after all nodes, even when no node was checked.
        MyBase.OnTranBatchOK()
    End Function


    ''' <summary>
    ''' For Access, vData is the file path; for SQL Server it is not read and the sets are found on
    ''' the server. Each row becomes a root node whose text is column 1 and whose Tag is the row
    ''' itself, which OnLoadTreeItem and OnTranProc read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrM
        MyBase.OnLoadTree(Nothing)
        Dim sSQL As String = ""
        '处理列表
        Dim adoTmpData As DataTable
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        adoTmpData = Nothing
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            adoTmpData = OnLoadDataFile(CType(vData, String))
        Else
            adoTmpData = OnLoadAcct()
        End If
        ' An empty table gives no nodes, as when the file is missing or no set was found on the
        ' server.
        For I As Integer = 0 To adoTmpData.Rows.Count - 1
            Dim dnode As TreeNode = TVItems.Nodes.Add(adoTmpData.Rows(I).Item(1))
            dnode.Tag = adoTmpData.Rows(I)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrM:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Reads the copys table of the Access file into rows of (ZtBh, DispName), with display text
    ''' "id-name" such as "001-Main". It also sets m_sFile and m_sConn. A missing file, or a
    ''' database type other than Access, returns the empty table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim adoTmpData As New DataTable
        Dim adoTmpDataNull As DataTable = Nothing
        Dim sTmpSQL As String
        Dim rowTmp As DataRow
        Dim vAcct As New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("DispName")
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            If System.IO.File.Exists(sFile) Then
                m_sFile = sFile
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "", "", "", "", "")

                sTmpSQL = "SELECT copy_id"
                sTmpSQL &= " ,copy_id +'-'+ copy_name"
                sTmpSQL &= " from [copys]"
                sTmpSQL &= " order by 1"

                '执行SQL语句
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                mFormInfo.MyP8Client.CommandText = sTmpSQL
                adoTmpData = mFormInfo.MyP8Client.GetDataTable()
                For I As Integer = 0 To adoTmpData.Rows.Count - 1
                    ' Rows whose id formats to an empty string are dropped.
                    If xFormat(adoTmpData.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                        rowTmp = vAcct.NewRow
                        rowTmp.Item("ZtBh") = xFormat(adoTmpData.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                        rowTmp.Item("DispName") = xFormat(adoTmpData.Rows(I).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                        vAcct.Rows.Add(rowTmp)
                    End If
                Next
            End If
        End If
        Return vAcct
    End Function

    ''' <summary>
    ''' Connects to master, leaving m_sConn pointing there, and reads column 0 of the first table
    ''' from xSQL_FindDB as the database name and column 1 as its display text. For each database it
    ''' reads co_name from copys and appends it after "|", so "cw01" with company "North" gives
    ''' "cw01|North". A database whose query fails or returns nothing keeps its plain name.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Dim vAcct As New DataTable
        ' The return value is set to a new empty table first, so the early exit below returns no
        ' rows rather than Nothing; reassigning vAcct afterwards does not change it.
        OnLoadAcct = vAcct
        Dim rowTmp As DataRow
        Dim sCompanyName As String
        Dim sConn As String

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Only the first table of the result is read.
        vAcct = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "vouchs", 0)(0)
        If IsNothing(vAcct) OrElse vAcct.Rows.Count = 0 Then
            MsgBox("无财务数据信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Dim vAcctEmp As New DataTable
        vAcctEmp.TableName = "AcctData"
        vAcctEmp.Columns.Add("ZtBh")
        vAcctEmp.Columns.Add("DispName")
        For I As Integer = 0 To vAcct.Rows.Count - 1
            If xFormat(vAcct.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                If bolConWithServer = True Then
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, vAcct.Rows(I).Item(0), cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, vAcct.Rows(I).Item(0), txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                ' Each database is queried over its own connection through GetSQLValues, which
                ' returns "" on error.
                sCompanyName = GetSQLValues(sConn, "select co_name from copys ")
                rowTmp = vAcctEmp.NewRow
                rowTmp.Item("ZtBh") = xFormat(vAcct.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                rowTmp.Item("DispName") = xFormat(vAcct.Rows(I).Item(1), clsComm.iDataFormat.iString, Nothing, 0) & IIf(sCompanyName = "", "", "|" & sCompanyName)
                vAcctEmp.Rows.Add(rowTmp)

            End If
        Next
        OnLoadAcct = vAcctEmp
    End Function

    ''' <summary>
    ''' Nodes whose Tag is not a DataRow only get the two base calls.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrM

        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                ' Takes the trimmed text between the first and second "|", so "cw01| North" gives
                ' "North".
                sCompanyName = Trim(Split(e.Text, "|")(1)) '实际帐套描述
            Else
                sCompanyName = Trim(e.Text) '实际帐套描述
            End If

            ' Years must load before periods, because OnLoadPeriod queries with the m_sConn that
            ' OnLoadYear builds.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrM:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Ignores its arguments. The range is the earliest start year and the latest end year in the
    ''' current set's acc_periods; periods running from 2019 to 2021 give 2019 and 2021, which go to
    ''' the base. A missing file, no rows, or an earliest year of 0 or less stops with a message
    ''' before the base gets a range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrM
        MyBase.OnLoadYear(0, 0)
        Dim MaxPeriod As Integer
        Dim MinPeriod As Integer
        Dim sSQL As String
        Dim sAcct As String
        ' Needs vAcct, which OnLoadTreeItem sets first; an error here jumps to the message box.
        sAcct = vAcct(0)

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            If File.Exists(m_sFile) = False Then
                MsgBox("该帐套信息已经丢失!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
            ' An Access file holds every set, so its connection depends only on m_sFile.
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_sFile, "", "", "", "", "", "", "", "")
        Else
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sAcct, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sAcct, txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
        End If

        sSQL = "select min(year(start_date)),max(year(end_date)) from acc_periods "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        MinPeriod = CInt(xFormat(dt.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0))
        MaxPeriod = CInt(xFormat(dt.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0))

        If MinPeriod <= 0 Then
            MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        MyBase.OnLoadYear(MinPeriod, MaxPeriod)
        Exit Function
ErrM:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Ignores its argument and lists the months of mFormInfo.iBegYear as two-digit strings, from
    ''' the lowest to the highest copy_month; 3 to 5 gives "03", "04" and "05".
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrM
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        ' These locals hide the class fields of the same names, so the fields used by the exports
        ' are not changed here.
        Dim EndPeriod, BegPeriod As Integer
        Dim dt As Object
        Dim iYear As Integer

        Dim arr As New ArrayList
        iYear = mFormInfo.iBegYear
        Dim sSQL As String = "select min(copy_month),max(copy_month) from acc_periods where year(start_date)=" & iYear
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(dt) AndAlso dt.Rows.Count <> 0 Then
            BegPeriod = xFormat(dt.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            EndPeriod = xFormat(dt.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        Else
            ' After this message the loop still runs, with the defaults below.
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        End If

        ' Missing or non-positive bounds fall back to a full year, 1 to 12.
        If BegPeriod <= 0 Then BegPeriod = 1
        If EndPeriod <= 0 Then EndPeriod = 12


        For i = BegPeriod To EndPeriod
            arr.Add(Format(i, "00"))
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrM:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Writes every period with its start and end dates, ordered by month. Like the other OnTran
    ''' methods, it returns False if the export fails or the run is stopped, and it advances the
    ''' progress bar one step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        Dim sSQL As String = ""
        sSQL = "SELECT copy_month"
        sSQL &= ",start_date"
        sSQL &= ",end_date"
        sSQL &= " From acc_periods"
        sSQL &= " Order by 1 "


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, _
            mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Calls the export with an empty query string; otherwise it follows OnTranPeriod.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim sSQL As String = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
            mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Same pattern as OnTranProjectType, for the project file.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim sSQL As String = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
            mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Exports the chart of accounts with a balance-direction column (1 for debit, -1 otherwise)
    ''' and a constant 0 as the last column.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSQL As String = ""

        sSQL = "SELECT  acc_id"
        sSQL &= ",acc_name"
        sSQL &= ",acc_type"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            ' SQL Server takes the direction from the if_debit flag.
            sSQL &= ",case when if_debit<>0 then 1 else -1 end"
        Else
            ' Access derives the direction from the first digit of acc_id: 1 or 4 gives 1, so
            ' "1001" gives 1 and "2202" gives -1.
            sSQL &= ",IIF(left(acc_id,1)=1 or left(acc_id,1)=4 ,1,-1)"
        End If

        sSQL &= ",0 AS Expr2"
        sSQL &= " FROM acc_chart  "
        sSQL &= " Order By 1"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function


    ''' <summary>
    ''' Exports balances signed by the same direction rule as OnTranAccount, so a bal_os of 500 on
    ''' account "2202" in Access becomes -500. When OnIsZZGLBal holds, it writes one row per account
    ''' and period from BegPeriod to EndPeriod, with this_od and this_oc. Otherwise it writes only
    ''' the opening balance of BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSQL As String = ""
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "SELECT a.acc_id AS 科目代码"
            sSQL &= ",a.copy_month"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= ",a.bal_os*(case when b.if_debit<>0 then 1 else -1 end) AS 期初余额 "
            Else
                sSQL &= ",a.bal_os*IIF(left(b.acc_id,1)=1 or left(b.acc_id,1)=4,1,-1) AS 期初余额 "
            End If
            sSQL &= ",0"
            sSQL &= ",this_od"
            sSQL &= ",this_oc"
            sSQL &= ",0"
            sSQL &= ",0"
            sSQL &= " FROM ledger a,acc_chart b"
            ' copy_month is converted to a number here so the BETWEEN compares numerically rather
            ' than as text, by each database's own function.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= " WHERE convert(int, a.copy_month) between " & BegPeriod & " and " & EndPeriod
            Else
                sSQL &= " WHERE int(a.copy_month) between " & BegPeriod & " and " & EndPeriod
            End If
            sSQL &= " and a.acc_id=b.acc_id "
            sSQL &= " ORDER BY 1,2"
        Else
            sSQL = "SELECT a.acc_id AS 科目代码"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL &= ",a.bal_os*(case when b.if_debit<>0 then 1 else -1 end) AS 期初余额 "
            Else
                sSQL &= ",a.bal_os*IIF(left(b.acc_id,1)=1 or left(b.acc_id,1)=4,1,-1) AS 期初余额 "
            End If
            sSQL &= ",0"
            sSQL &= " FROM ledger a,acc_chart b"
            ' copy_month is matched as text, so BegPeriod is padded: 3 becomes '03'.
            sSQL &= " WHERE a.copy_month  = '" & Format(BegPeriod, "00") & "'and a.acc_id=b.acc_id "
            sSQL &= " ORDER BY 1"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports voucher lines joined to their headers on number, period and type, for vouchers dated
    ''' in CurYear with a month from BegPeriod to EndPeriod. The filter uses v_date, not copy_month.
    ''' The first column is NULL, and rows are ordered by period, type and number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSQL As String = ""
        sSQL = "SELECT NULL"
        sSQL &= ",a.v_date as 制单日期"
        sSQL &= ",a.copy_month as 会计期间"
        sSQL &= ",a.v_type as 凭证类型"
        sSQL &= ",a.v_no as 凭证号"
        sSQL &= ",a.att_num as 附件"
        sSQL &= ",b.acc_id as 科目代码"
        sSQL &= ",b.abs_text as 凭证摘要"
        sSQL &= ",b.amt_debit as 借方金额"
        sSQL &= ",b.amt_credit as 贷方金额"
        sSQL &= ",b.num_debit as 借方数量"
        sSQL &= ",b.num_credit as 贷方数量"
        sSQL &= ",a.operator as 制单人员"
        sSQL &= " FROM vouchs a,vouch_info b "
        sSQL &= " WHERE a.v_no=b.v_no and a.copy_month=b.copy_month and a.v_type=b.v_type" _
            & " and year(a.v_date) = " & CurYear
        sSQL &= " and month(a.v_date) between " & BegPeriod & "and " & EndPeriod
        sSQL &= " ORDER BY 3,4,5  "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Runs one set's export with the selection and database type current at call time.
    ''' lPeriodCount is derived before the main file is written, since xExportDefineFile receives
    ''' it. On error the message is logged under the export path and the function returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrM
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        ' Export queries built after this point take the branches of the set's database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0

        lPeriodCount = EndPeriod - BegPeriod + 1

        ' This uses the connection that OnTranProc built for the set being exported.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        pAvi.xSetTipText("正在创建主文件...")
        ' A failed main file ends the export with False before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, _
            lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function '导出主文件
        pAvi.xAddStep()
        ' Data files are written only when finance data is among the chosen export kinds;
        ' otherwise the export finishes with just the main file.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ' A failed or stopped step skips the later ones and returns False. Only file types
            ' selected for export are written.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()
        Return True
ErrM:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' True when the file type's numeric value is in the shared list of chosen file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs a single-value query on its own P8Client, leaving mFormInfo.MyP8Client and its
    ''' connection untouched. It returns "" when the value formats to empty or when any step raises
    ''' an error.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        Dim clientSQL As CommLib.P8Client
        On Error GoTo ErrM
        clientSQL = New CommLib.P8Client(m_DataBaseType)

        GetSQLValues = ""
        clientSQL.ConnectionString = sConn
        clientSQL.CommandText = sSQL
        Dim strVlaue As String = xFormat(clientSQL.GetValue.ToString, clsComm.iDataFormat.iString, Nothing, 0)
        If strVlaue <> "" Then Return strVlaue
        Return GetSQLValues
ErrM:
        Return GetSQLValues
    End Function


End Class
