' Exports ledger data from an accounting package that stores its books as DBF tables, acting as a
' plugin form driven by a p8Form host. OnP8Start configures the host, and OnP8Search and
' OnAutoSearch locate the install folder and its account file. OnLoadTree fills TVItems with one
' node per account set, each tagged with a DataRow. Selecting a node in OnLoadTreeItem resolves
' the data folder into mDBName, sets the connection string and reloads years and periods. On
' export, OnTranProc walks the checked nodes, and OnMyTranProc runs the period, project, account,
' balance and voucher steps in turn, sharing mDBName, CurYear, BegPeriod, EndPeriod and pAvi set
' by the earlier calls.
Option Strict Off
Option Explicit On
Imports System.IO
Imports p8Form
Imports CommLib
Imports SysProg
Public Class frmDC
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Current account-set row, read by index: 0 is the set code, 1 the name and 2 the database or
    ''' folder value.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc; every OnTran* step calls xAddStep and checks xStoped on it, so
    ''' OnTranProc must run before any export step.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount, lDays As Integer

    ''' <summary>
    ''' Seeded from the shared globals and refreshed from them at the start of OnMyTranProc;
    ''' OnLoadPeriod overwrites the period pair with 1 and 12 in between.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Replaced in OnLoadTree by the host's chosen type and copied into the DBType column of every
    ''' tree row.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_DBaseIII
    Private iExportInfo As System.Collections.ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed unchanged to the account, opening-balance and
    ''' voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Folder holding the yearly DBF tables; OnLoadYear and OnTranGLBal list files in it and the
    ''' SQL names its tables.
    ''' </summary>
    Private mDBName As String = ""
    Private m_sConn As String

    Public Sub New()
        MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Fills mFormInfo between two base calls: the account file is always named ctz.DBF with no
    ''' path choice, while the data file is picked as a path filtered to *.DBF; only the financial
    ''' export and the DBase III type are offered.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        'P8FORM 单元 初始化
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_DBaseIII}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ctz.DBF"
        mFormInfo.AcctFileCaption = "达成帐套文件(ctz.DBF)"
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "(*.DBF)"
        mFormInfo.DataFileCaption = "达成数据文件 (*.DBF)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        'P8FORM 单元 搜索
        Dim HT As New Hashtable
        Dim Ar As New ArrayList
        Dim sPath As String = ""

        ' An empty default means no install key was found, so an empty list is returned; otherwise
        ' the list holds one Hashtable with the keys sName and sPara.
        sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "SOFTWARE\达诚财务软件", "InstPath", "")
        If sPath <> "" Then
            sName = "达诚财务软件"
            HT.Add("sName", sName)
            HT.Add("sPara", sPath)
            Ar.Add(HT)
        End If
        Return Ar
    End Function

    ''' <summary>
    ''' StartPara is taken as the install folder, so "C:\X" is checked as "C:\X\ZW01\ctz.DBF"; any
    ''' runtime error falls through to ErrHand and returns the False set first.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '* P8FORM 单元 搜索
        On Error GoTo ErrHand
        Dim sFile As String

        OnAutoSearch = False
        If StartPara <> "" Then
            sFile = clsComm.OnlyText(StartPara) & "\ZW01\ctz.DBF"
            If System.IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                cobServer.Text = sFile
                OnAutoSearch = True
            End If
        End If

ErrHand:
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrHand
        '帐套文件
        Dim row As DataRow
        Dim sSql As String, sconn As String
        Dim dt As New System.Data.DataTable
        OnLoadAcctFile = dt
        ' Connects to the account file itself; for DBF types the file path is the data source.
        sconn = (DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", ""))
        ' Lists each set's code and trimmed name, skipping dwbh 999 and sorting by code.
        sSql = "select Tzbh "
        sSql = sSql & ",trim(dwmc) "
        sSql = sSql & " from ctz"
        sSql = sSql & " where dwbh <> 999"
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sconn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable

        ' The result is rebuilt with the same six columns OnLoadDataFile uses, so OnLoadTree can
        ' read DispName as column 5 from either source.
        OnLoadAcctFile = New DataTable
        OnLoadAcctFile.TableName = "AcctData"
        OnLoadAcctFile.Columns.Add("ZtBh")
        OnLoadAcctFile.Columns.Add("ZtName")
        OnLoadAcctFile.Columns.Add("Database")
        OnLoadAcctFile.Columns.Add("ServerName")
        OnLoadAcctFile.Columns.Add("DBType")
        OnLoadAcctFile.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        OnLoadAcctFile.Columns.Add("DispName")

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("达成财务软件帐套信息丢失!", MsgBoxStyle.Information)
            ' Returns the column-only table, so OnLoadTree adds no nodes.
            Exit Function
        End If
        For i As Integer = 0 To dt.Rows.Count - 1
            If clsComm.xFormat(dt.Rows(i).Item(0)) <> "" Then
                row = OnLoadAcctFile.NewRow()
                row.Item("ZtBh") = clsComm.xFormat(dt.Rows(i).Item(0))
                row.Item("ZtName") = clsComm.xFormat(dt.Rows(i).Item(1))
                ' Database gets the name, not a path; OnLoadTreeItem and iniTranPar test it as a
                ' folder and otherwise build the ZW folder from the code.
                row.Item("Database") = clsComm.xFormat(dt.Rows(i).Item(1))

                row.Item("ServerName") = mFormInfo.AcctServer
                row.Item("DBType") = m_DataBaseType
                row.Item("DispName") = clsComm.xFormat(dt.Rows(i).Item(0)) & "|" & clsComm.xFormat(dt.Rows(i).Item(1))
                OnLoadAcctFile.Rows.Add(row)
            End If
        Next i
        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Returns Nothing when sFile is not an existing directory; otherwise one row with code "01",
    ''' the folder path as Database and its last segment as name.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        '数据文件?
        Dim dt As DataTable = Nothing, row As DataRow
        If Not Directory.Exists(sFile) Then Exit Function
        dt = New System.Data.DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If System.IO.Directory.Exists(sFile) Then
            row = dt.NewRow()
            row.Item("ZtBh") = "01"
            row.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            row.Item("Database") = sFile
            row.Item("ServerName") = cobServer.Text
            row.Item("DBType") = m_DataBaseType
            row.Item("DispName") = "01" & "|" & clsComm.xGetFileNameWOExt(sFile)
            dt.Rows.Add(row)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Derives the selectable year range from the yearly BEZ tables in mDBName; with the (0,0) call
    ''' from OnLoadTreeItem, files BEZ2018.DBF and BEZ2020.DBF give 2018 to 2020.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrHand

        MyBase.OnLoadYear(0, 0)
        Dim dt As DataTable
        Dim FileName, tmpStr As String, tmplong As Long
        FileName = Dir(mDBName & "\BEZ*.DBF", FileAttribute.Normal)
        Do While FileName <> ""
            ' BEZ.DBF (the bez table) matches too and holds no year; Dir returns the files in no
            ' set order, so it is told by its name.
            If IsNumeric(Mid(FileName, 4, 4)) Then
                ' Characters 4 to 7 of the name: "BEZ2019.DBF" gives 2019.
                tmplong = clsComm.xFormat(Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(FileName, 7), 4), clsComm.iDataFormat.iInteger)

                ' A zero start adopts the first year found, so the min test below has a real value
                ' to compare.
                If iStartYear = 0 Then iStartYear = tmplong

                If tmplong < iStartYear Then iStartYear = tmplong
                If tmplong > iEndYear Then iEndYear = tmplong

            End If
            FileName = Dir()
        Loop

        ' No yearly table found leaves iEndYear at 0; the base is then left with only the earlier
        ' (0,0) call.
        If iEndYear = 0 Then MsgBox("无可用年度!", MsgBoxStyle.Critical) : Exit Function

        MyBase.OnLoadYear(iStartYear, iEndYear)

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Ignores arrPeriod and always offers months 1 to 12, resetting BegPeriod and EndPeriod to
    ''' match.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrHand
        Dim arList As System.Collections.ArrayList
        MyBase.OnLoadPeriod(Nothing)
        arList = New System.Collections.ArrayList
        Dim iYear As Integer

        iYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12

        For i As Integer = BegPeriod To EndPeriod
            arList.Add(i)
        Next i

        MyBase.OnLoadPeriod(arList)

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        'P8FORM 单元 载入树 - 帐套
        On Error GoTo ErrHand
        MyBase.OnLoadTree(Nothing)
        ' Taken before loading so each row's DBType records the host's current choice.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = CType(sFile, String)
        ' The account style reads ctz.DBF for all sets; any other style treats sFile as one data
        ' folder.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dt = OnLoadDataFile(CType(sFile, String))
        End If

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Column 5 is DispName in "code|name" form, which iniTranPar splits to get the company
            ' name.
            Dim Node As TreeNode = TVItems.Nodes.Add(CType(dt.Rows(i).Item(5), String))
            Node.Tag = dt.Rows(i)
        Next i
        TVItems.ExpandAll()
        ' Selecting the first node is expected to drive OnLoadTreeItem, which connects and loads
        ' years.
        OnSelectFristAcct(TVItems)
        Exit Sub

ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '//////////如果登录的树是帐套树
        If e.Tag.GetType = GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, System.Data.DataRow)
            mDBName = clsComm.OnlyText(vAcct(2))
            If Not System.IO.Directory.Exists(mDBName) Then
                ' Fallback folder is built from cobServer's account file path taken up two levels
                ' plus "ZW" and the set code.
                mDBName = clsFile.GetParentPath(clsFile.GetParentPath(Me.cobServer.Text)) & "\ZW" & Format(clsComm.xFormat(vAcct(0)), "00")
                txtCustName.Text = clsComm.xFormat(vAcct(1))
            Else
                txtCustName.Text = clsComm.xFormat(vAcct(1))
            End If

            ' Either the host's stored server or the IP, instance and port boxes; for DBF types
            ' mDBName is the data source in both.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Must follow the connection set-up, since OnLoadYear scans mDBName, which was just
            ' resolved.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If

    End Sub

    '////////////////////////////////////////////////////////////////////////
    '下面是数据转出程序
    '////////////////////////////////////////////////////////////////////////
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim Node As TreeNode
        For Each Node In e.Nodes
            If Node.Checked AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType = GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Repeats OnLoadTreeItem's folder and connection set-up for one checked node, sets the company
    ''' name, then starts one batch through the host; years and periods are not reloaded here.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, System.Data.DataRow)

        mDBName = vAcct(2)

        If Not System.IO.Directory.Exists(mDBName) Then
            ' The code is formatted as an integer, so code "3" gives folder "ZW03".
            mDBName = clsFile.GetParentPath(clsFile.GetParentPath(Me.cobServer.Text)) & "\ZW" & Format(clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iInteger), "00")
            txtCustName.Text = clsComm.xFormat(vAcct(1))
        Else
            txtCustName.Text = clsComm.xFormat(vAcct(1))
        End If

        If InStr(e.Text, "|") > 0 Then
            ' Text after the bar is the name: "01|Main" gives "Main"; text without a bar is used
            ' whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops with False before any work when OnCheckInput fails; the progress bar's step count
    ''' comes from clsProStep before the nodes are walked.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim clsStep As New clsProStep(Me)
        pAvi.xSetProgressStep(clsStep.OnGetSetp(), 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Runs the export steps for the current account set, each guarded by its selected file type.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolTran As Boolean = False
        ' Reloads year and period from the shared globals, overriding the 1 to 12 range set by
        ' OnLoadPeriod.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolTran = False

        pAvi.xSetTipText("正在创建主文件...")
        OnMyTranProc = False
        '需要从数据库重载数据
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then Exit Function

        pAvi.xAddStep()
        ' AndAlso skips an unselected type without failing; a selected step that fails exits with
        ' False and OnExportOK is not called.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then


            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function '期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '科目余额表

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If
        mExportClass.OnExportOK()
        Return True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        '期间
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' An empty query is passed, leaving the row source to the export class.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True

    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProject = True

    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        ' First half gives main accounts from bzz: code, name, first character as class, -1 when
        ' ZMX is '√' else 1, parent '', level 1, and leaf 1 when the year's bez table has no
        ' sub-account for it.
        sSql = "select distinct a.zhh,a.zhm,left(a.zhh,1),iif(a.ZMX='√',-1,01),0,'',1,iif(b.zhh is null,1,0)"
        sSql = sSql & " from bzz a left join bez" & CurYear & " b on a.zhh = b.zhh"
        sSql = sSql & " Union All"
        sSql = sSql & " select"
        ' Second half gives each sub-account from bez<year>, coded as trimmed main code plus sub
        ' code.
        sSql = sSql & " RTrim (zhh) + ezhh, ezhm"
        sSql = sSql & " ,left(zhh,1),iif(EMX='√',-1,01),0"
        ' Parent is the main code plus the longest strict prefix among the sub codes in bez; with
        ' subs "01" and "0101" under "101", row "0101" gets "10101" and row "01" gets "101".
        sSql = sSql & " ,rtrim(zhh)+iif((select max(ezhh) from bez where zhh=b.zhh and b.ezhh like ezhh+'%' and  b.ezhh <> ezhh) is null,'',(select max(ezhh) from bez where zhh=b.zhh and b.ezhh like ezhh+'%' and  b.ezhh <> ezhh))"
        ' Level is the count of strict-prefix sub codes, mapped 0 to 2 and n to n + 2: "01" is
        ' level 2 and "0101" level 3.
        sSql = sSql & " ,(SELECT iif(count(*)=0,1,count(*)+1) FROM bez WHERE ltrim(rtrim(b.ezhh)) LIKE ltrim(rtrim(ezhh)) + '%' and ltrim(rtrim(b.ezhh))>ltrim(rtrim(ezhh)) and zhh=b.zhh)+1"
        ' Leaf is 1 only when no longer sub code extends this one, so "01" gets 0 when "0101"
        ' exists.
        sSql = sSql & " ,(SELECT iif(count(*)=0,1,0) FROM bez WHERE ltrim(rtrim(ezhh)) LIKE ltrim(rtrim(b.ezhh)) + '%' and ltrim(rtrim(ezhh))>ltrim(rtrim(b.ezhh)) and zhh=b.zhh)"
        sSql = sSql & " from bez" & CurYear & " b"
        sSql = sSql & " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True

    End Function
    ''' <summary>
    ''' Builds balance rows from one M table per main account: for CurYear 2019 the pattern
    ''' "m19*.DBF" finds "M19101.DBF", whose first three and last four characters are cut to leave
    ''' account "101".
    ''' </summary>
    Private Function OnTranGLBal() As Boolean '科目余额表
        Dim FileName As String
        Dim tmpStr, sSql As String
        Dim BegTime As Long
        Dim bolAppend As Boolean
        Dim tmpvalue As Double
        Dim tmpArry() As String
        Dim tmpint As Integer
        Dim tmpyue As String

        sSql = ""
        OnTranGLBal = False
        ' This branch writes month-by-month movement for BegPeriod to EndPeriod, while the other
        ' writes only the opening balance.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            bolAppend = False

            FileName = Dir(mDBName & "\m" & Format(clsComm.xFormat(Microsoft.VisualBasic.Right(CurYear, 2), clsComm.iDataFormat.iInteger), "00") & "*.DBF", FileAttribute.Normal)
            sSql = ""
            Do While FileName <> ""
                FileName = Microsoft.VisualBasic.Right(FileName, Len(FileName) - 3)

                tmpStr = Microsoft.VisualBasic.Left(FileName, Len(FileName) - 4)
                tmpvalue = Val(Microsoft.VisualBasic.Right(CurYear.ToString(), 2))
                tmpyue = tmpvalue.ToString("00") & tmpStr
                sSql = "select '" & tmpStr & "'"
                sSql = sSql & " ,MYUE"
                ' Opening is the previous month's MRI 99 balance, signed +1 for the debit flag and
                ' -1 otherwise, then multiplied by -1 when the account's ZMX is '√'.
                sSql = sSql & " ,(select sum(iif(Mjdbz = '借',1,-1)*MYE) from M" & tmpyue & " where MYUE=b.MYUE-1 and MRI=99)*(select iif(ZMX='√',-1,01) from bzz where zhh='" & tmpStr & "')"
                sSql = sSql & " ,0"
                sSql = sSql & " ,sum(MJFJE)"
                sSql = sSql & " ,sum(MDFJE)"
                sSql = sSql & " ,0"
                sSql = sSql & " ,0"
                sSql = sSql & " from M" & tmpyue & " b"
                ' MRI 88 rows carry the month's debit and credit totals, summed per month for the
                ' main account.
                sSql = sSql & " where(MRI = 88)"
                sSql = sSql & " and MEJKM is not null"
                sSql = sSql & " and MYUE between " & BegPeriod & " and " & EndPeriod
                sSql = sSql & " group by MYUE"
                sSql = sSql & " union all "
                ' The second half repeats per sub-account row, with the code as main code plus
                ' MEJKM and the sign taken from EMX.
                sSql = sSql & " select '" & tmpStr & "'+iif(MEJKM is null,'',MEJKM) "
                sSql = sSql & " ,MYUE"
                sSql = sSql & " ,(select MYE*iif(Mjdbz = '借',1,-1) from M" & tmpyue & " where iif(MEJKM is null,'',MEJKM)=iif(b.MEJKM is null,'',b.MEJKM) and MYUE=b.MYUE-1 and MRI=99) *(select iif(EMX='√',-1,01) from bez" & CurYear & " where ZHH='" & tmpStr & "' and EZHH=b.MEJKM)"
                sSql = sSql & " ,0"
                sSql = sSql & " ,MJFJE"
                sSql = sSql & " ,MDFJE"
                sSql = sSql & " ,0"
                sSql = sSql & " ,0"
                sSql = sSql & " from M" & tmpyue & " b"
                sSql = sSql & " where MRI=88"
                sSql = sSql & " and MYUE between " & BegPeriod & " and " & EndPeriod
                sSql = sSql & " order by 2,1"

                ' The first file overwrites the output and every later file appends.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, bolAppend, 1, "") Then Exit Function

                bolAppend = True
                FileName = Dir()
            Loop


        Else

            FileName = Dir(mDBName & "\m" & Format(clsComm.xFormat(Microsoft.VisualBasic.Right(CurYear, 2), clsComm.iDataFormat.iInteger), "00") & "*.DBF", FileAttribute.Normal)
            sSql = ""
            bolAppend = False
            Do While FileName <> ""
                FileName = Microsoft.VisualBasic.Right(FileName, Len(FileName) - 3)

                tmpStr = Microsoft.VisualBasic.Left(FileName, Len(FileName) - 4)
                sSql = "SELECT '" & tmpStr & "'"
                sSql = sSql & " ,sum(iif(Mjdbz = '借',1,-1)*MYE)"
                sSql = sSql & "*(select iif(ZMX='√',-1,01) from bzz where zhh='" & tmpStr & "')"
                sSql = sSql & ",0"
                sSql = sSql & " FROM m"
                sSql = sSql & CInt(Microsoft.VisualBasic.Right(CurYear, 2)).ToString("00") & tmpStr & " a"
                ' Opening balance is the MRI 99 row of month BegPeriod - 1, with a null month read
                ' as 0, so BegPeriod 1 reads month 0.
                sSql = sSql & " where iif(Myue is null,0,Myue) = " & BegPeriod - 1 & " and Mri = 99"
                sSql = sSql & " and mejkm is not null"
                sSql = sSql & " union all "
                sSql = sSql & " select '" & tmpStr & "'+iif(mejkm is null,'',mejkm)"
                sSql = sSql & " ,iif(Mjdbz = '借',1,-1)*MYE*iif(mejkm is null, (select iif(ZMX='√',-1,01) from bzz where zhh='" & tmpStr & "') ,(select iif(EMX='√',-1,01) from bez" & CurYear & " where ZHH='" & tmpStr & "' and EZHH=a.mejkm))"
                sSql = sSql & ",0"
                sSql = sSql & " FROM m"
                sSql = sSql & CInt(Microsoft.VisualBasic.Right(CurYear, 2)).ToString("00") & tmpStr & " a"
                sSql = sSql & " where iif(Myue is null,0,Myue) = " & BegPeriod - 1 & " and Mri = 99"

                sSql = sSql & " order by 1 "

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, bolAppend, iMaxProjectCount, "") Then Exit Function
                bolAppend = True
                FileName = Dir()
            Loop
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLBal = True

    End Function
    ''' <summary>
    ''' Reads one voucher table per month, named P&lt;yy&gt;&lt;mm&gt;: 2019 month 3 reads
    ''' P1903.DBF, and months without a file are skipped.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean '凭证
        Dim FileName As String
        Dim i As Integer
        Dim tmpStr, sSql As String
        Dim BegTime As String

        sSql = ""
        OnTranGLVoucher = False
        For i = BegPeriod To EndPeriod
            FileName = "P" & Format(clsComm.xFormat(Microsoft.VisualBasic.Right(CurYear, 2), clsComm.iDataFormat.iInteger), "00") & Format(i, "00")
            If System.IO.File.Exists(mDBName & "\" & FileName & ".DBF") Then
                sSql = ""
                sSql = sSql & "SELECT ''"
                ' Voucher key is year, month and Pri joined by dashes, such as "2019-3-12".
                sSql = sSql & ",'" & CurYear & "'+'-'+'" & i & "'+'-'+ltrim(str(Pri))"
                sSql = sSql & "," & i
                sSql = sSql & ",''"
                sSql = sSql & ",Pzh"
                sSql = sSql & ",Pdj"
                ' Account code is the trimmed main code followed by the trimmed sub code, with
                ' nulls taken as empty.
                sSql = sSql & ",trim(iif(Pzhh is null,'',Pzhh)) + trim(iif(Pezhh is null,'',Pezhh))"
                sSql = sSql & ",Pzy"
                sSql = sSql & ",Pjfje"
                sSql = sSql & ",Pdfje"
                sSql = sSql & ",0"
                sSql = sSql & ",0"
                sSql = sSql & ",Pzzr"
                sSql = sSql & " FROM P" & Format(clsComm.xFormat(Microsoft.VisualBasic.Right(CurYear, 2), clsComm.iDataFormat.iInteger), "00") & Format(i, "00") & " as m "
                ' Lines with an empty main account code are left out.
                sSql = sSql & " where Pzhh <> ''"
                sSql = sSql & vbCrLf & " order by 2,4,5"


                ' Only the BegPeriod month starts a new output; later months append.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), iMaxProjectCount, "") Then Exit Function
            End If
        Next i

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number before it is looked up in the selected file types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
