' Reads account sets, years, periods and ledger data from a financial package's Access .mdb files
' and writes them out through the shared export class. OnP8Start configures the form, and
' OnP8Search and OnAutoSearch locate an installation. OnLoadTree lists the account sets from the
' para table, and selecting one stores its row in vAcct and loads the year and period lists from
' credence. OnTranProc visits every checked account node, pointing MyP8Client at that node's file
' before calling OnTranBatch. OnMyTranProc copies the chosen year and period range into fields and
' runs each enabled export step in a fixed order, stopping at the first failure.
Option Strict Off
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsReg
Imports CommLib.clsFile
Imports CommLib.clsExportTran

Public Class frmHZAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Configuration handed to the base form; its MyP8Client runs every query here, and each method
    ''' resets its ConnectionString before querying because the client is shared.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Row from an "AcctData" table (ZtBh, ZtName, Database, ServerName, DBType, DispName, Zt);
    ''' index 1 is the display name and index 2 is the .mdb path used for connections.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    ''' <summary>
    ''' Created in OnTranProc; every export step checks xStoped and calls xAddStep after it
    ''' succeeds.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private m_dbArr As ArrayList() = Nothing
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are filled in OnMyTranProc and concatenated directly into
    ''' the balance and voucher SQL text.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Set to 1 before the project exports and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private hTmpTable As DataTable

    ''' <summary>
    ''' Credentials used in the year, period and transfer connection strings; OnLoadDataFile reads
    ''' the login text boxes instead.
    ''' </summary>
    Private sDB, sUser, sPWD As String
    ''' <summary>
    ''' Taken from the selected row's display name and used as the table prefix in fn_TBName.
    ''' </summary>
    Private sZtName As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice, first with Nothing, then with the configured object once every
        ' field below is set.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "海众财务软件数据文件(*.mdb)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "海众财务软件数据文件(*.mdb)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' 检测安装的海众财务软件
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        On Error GoTo L0

        Dim htbReturn As New Hashtable
        Dim arrReturn As New ArrayList
        Dim iFindIndex As Integer

        ' Each uninstall subkey is checked; a match needs only the publisher pattern, since Like
        ' with leading and trailing wildcards accepts any publisher containing the text.
        Dim sArr() As String = RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")
        For i As Integer = 0 To sArr.Length - 1
            Dim sPublisher As String
            sPublisher = OnlyText(RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sArr(i), "Publisher", ""))
            Dim sName As String
            sName = OnlyText(RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sArr(i), "DisplayName", ""))
            If sPublisher Like "*海众*" Then
                Dim sPath = OnlyText(RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sArr(i), "UninstallString", ""))
                ' The folder holding the uninstaller is reported as the parameter, not the
                ' uninstaller's own path.
                sPath = clsFile.GetParentPath(sPath)
                ' A fresh Hashtable is needed for each match because calling Add on an existing
                ' key throws.
                htbReturn = New Hashtable
                htbReturn.Add("sName", sName)
                htbReturn.Add("sPara", sPath)
                arrReturn.Add(htbReturn)
            End If
        Next

        Return arrReturn

L0:
        ' After the message, the function falls through and returns Nothing rather than a partial
        ' list.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 自动搜索
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Dim bAutoSearch As Boolean = False
        ' An empty parameter or a missing ini file leaves the result False; when the file is
        ' found, its full path becomes the account file.
        If StartPara <> "" Then
            Dim sFile As String = StartPara & "\海众.ini"
            If System.IO.File.Exists(sFile) Then
                mFormInfo.AcctFile = sFile
                bAutoSearch = True
            End If
        End If

L0:
        ' Errors also land here, so a failure returns whatever bAutoSearch held at that point.
        Return bAutoSearch
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim sConn As String
        Dim sSql As String
        Dim hRsTmp As New DataTable
        Dim hTmpTable As DataTable
        ' The empty table created above is bound as the return value before hRsTmp is reassigned,
        ' so the early exit returns an empty table with no columns.
        OnLoadAcctFile = hRsTmp

        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDB, cobServer.Text, , , sUser, sPWD)
        ' c2 is selected three times, so Item(1) and Item(2) hold the same value; DISTINCT then
        ' dedupes on c1 and c2 alone.
        sSql = "select distinct c1"
        sSql &= ",c2"
        sSql &= ",c2"
        sSql &= ",c2"
        sSql &= " from para"
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql

        hRsTmp = mFormInfo.MyP8Client.GetDataTable

        hTmpTable = New DataTable
        hTmpTable.TableName = "AcctData"
        hTmpTable.Columns.Add("ZtBh")
        hTmpTable.Columns.Add("ZtName")
        hTmpTable.Columns.Add("Database")
        hTmpTable.Columns.Add("ServerName")
        hTmpTable.Columns.Add("DBType")
        hTmpTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        hTmpTable.Columns.Add("DispName")
        hTmpTable.Columns.Add("Zt")
        If IsNothing(hRsTmp) = True OrElse hRsTmp.Rows.Count = 0 Then
            MsgBox("海众财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim hRow As DataRow

        For i As Integer = 0 To hRsTmp.Rows.Count - 1
            hRow = hTmpTable.NewRow
            hRow("ZtBh") = xFormat((hRsTmp.Rows(i).Item(0)))
            hRow("ZtName") = xFormat((hRsTmp.Rows(i).Item(1)))
            hRow("Database") = sDB
            hRow("ServerName") = cobServer.Text
            hRow("DBType") = m_DataBaseType
            ' Built as code and name, for example "001|Main", which iniTranPar later splits on "|"
            ' to recover the name.
            hRow("DispName") = xFormat((hRsTmp.Rows(i).Item(0))) & "|" & xFormat((hRsTmp.Rows(i).Item(1)))
            hRow("Zt") = xFormat((hRsTmp.Rows(i).Item(2)))
            hTmpTable.Rows.Add(hRow)
        Next

        OnLoadAcctFile = hTmpTable
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim hRsTmp As DataTable

        ' A missing file returns Nothing, which OnLoadTree treats as an empty tree.
        If System.IO.File.Exists(sFile) = False Then
            Exit Function
        End If

        hRsTmp = New DataTable
        Dim hTmpTable As New DataTable
        Dim hRow As DataRow

        hTmpTable.TableName = "AcctData"
        hTmpTable.Columns.Add("ZtBh")
        hTmpTable.Columns.Add("ZtName")
        hTmpTable.Columns.Add("Database")
        hTmpTable.Columns.Add("ServerName")
        hTmpTable.Columns.Add("DBType")
        hTmpTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        hTmpTable.Columns.Add("DispName")
        hTmpTable.Columns.Add("Zt")

        Dim sConn, sSql As String
        ' Unlike the other queries, this one logs in with the login text boxes.
        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, , , txtUID.Text, txtPWD.Text)
        sSql = "select DISTINCT c1"
        sSql &= ",c2"
        sSql &= ",c2"
        sSql &= ",c2"
        sSql &= " from para"
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql

        hRsTmp = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(hRsTmp) = True OrElse hRsTmp.Rows.Count = 0 Then
            MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To hRsTmp.Rows.Count - 1
            ' Rows with a blank first column are skipped, so a table of only blank codes yields an
            ' empty, not a missing, result.
            If xFormat(hRsTmp.Rows(i).Item(0)) <> "" Then
                hRow = hTmpTable.NewRow()
                hRow("ZtBh") = xFormat((hRsTmp.Rows(i).Item(0)))
                hRow("ZtName") = xFormat((hRsTmp.Rows(i).Item(2)))
                ' Storing the file path in Database is what lets later steps reopen the same .mdb
                ' through vAcct(2).
                hRow("Database") = sFile
                hRow("ServerName") = cobServer.Text
                hRow("DBType") = m_DataBaseType
                hRow("DispName") = xFormat((hRsTmp.Rows(i).Item(1)))
                hRow("Zt") = ""
                hTmpTable.Rows.Add(hRow)
            End If
        Next

        OnLoadDataFile = hTmpTable
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim iEndPeriod As Integer
        Dim iBegYear As Integer

        On Error GoTo L0

        Dim sTmp As String = ""
        Dim rsTmp As New DataTable
        sTmp = "select distinct year(dat) as A"
        sTmp &= " from credence"
        sTmp &= " order by 1"
        ' vAcct must already be set; with no selection the lookup raises, and the handler shows
        ' the error.
        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, , , sUser, sPWD)
        mFormInfo.MyP8Client.CommandText = sTmp
        rsTmp = mFormInfo.MyP8Client.GetDataTable

        If rsTmp.Rows.Count > 0 Then
            ' Years come back ascending, so the first row is the start year and the last is the
            ' end year; for vouchers spanning three years, the first and third are passed. No
            ' vouchers leaves both at 0.
            iBegYear = rsTmp.Rows(0)(0)
            iEndPeriod = rsTmp.Rows(rsTmp.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iBegYear, iEndPeriod)
        Exit Function

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        BegPeriod = 1

        On Error GoTo L0

        Dim arrPeriod1 As New ArrayList
        Dim rsTmp As New DataTable
        Dim sSql As String

        Dim iEndYear As Integer
        ' Months are read for mFormInfo.iBegYear, the start year, not the end year.
        iEndYear = mFormInfo.iBegYear

        sSql = "select distinct month(dat)"
        sSql &= " from credence"
        sSql &= " where year(dat) = " & iEndYear
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, , , sUser, sPWD)
        mFormInfo.MyP8Client.CommandText = sSql
        rsTmp = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(rsTmp) = True OrElse rsTmp.Rows.Count <= 0 Then
            ' A file with no vouchers in that year still offers twelve periods.
            EndPeriod = 12
        Else
            ' The period count is the largest voucher month; months come back ascending.
            ' Months 1, 2, 3 give 3; months 1 and 3 also give 3.
            EndPeriod = rsTmp.Rows(rsTmp.Rows.Count - 1)(0)
        End If

        ' Periods always start at 1; with EndPeriod 3 the list is 1, 2, 3.
        For i As Integer = BegPeriod To EndPeriod
            arrPeriod1.Add(i)
        Next i

        MyBase.OnLoadPeriod(arrPeriod1)
        Exit Function

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim rsTmp As DataTable = Nothing
        ' Both collect styles read the list through OnLoadDataFile.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            rsTmp = OnLoadDataFile(sFile)
        Else
            rsTmp = OnLoadDataFile(sFile)
        End If
        If IsNothing(rsTmp) Then Exit Sub
        For i As Integer = 0 To rsTmp.Rows.Count - 1
            Dim iND As TreeNode
            ' Each account set becomes one top-level node whose text is the name column and whose
            ' Tag is the whole row, which OnLoadTreeItem and GetNode depend on.
            iND = TVItems.Nodes.Add(rsTmp.Rows(i).Item(1))
            iND.Tag = rsTmp.Rows(i)
        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with a DataRow load details; other nodes are ignored.
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            ' Here mDBName holds the display name; iniTranPar later replaces it with the file path
            ' at index 2.
            mDBName = vAcct(1)
            sZtName = vAcct(1)
            Me.txtCustName.Text = e.Text
            ' vAcct must be set before this call because both loaders build their connection from
            ' vAcct(2); years load before periods, whose query reads mFormInfo.iBegYear.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <param name="e">树结点</param>
    Private Function GetNode(ByVal e As Object) As Boolean
        ' The parameter is late-bound, so the TreeView and any TreeNode can both be passed, since
        ' each exposes Nodes.
        For Each iND As TreeNode In e.Nodes
            ' Only checked leaves tagged with a row are transferred; every other node is searched
            ' recursively, and unchecked leaves have no children, so nothing happens for them.
            If iND.Checked = True AndAlso iND.Nodes.Count = 0 AndAlso (iND.Tag.GetType Is GetType(System.Data.DataRow)) Then
                GetNode = True
                iniTranPar(iND)
            Else
                ' The recursive result is discarded, so True is returned only when a match sits
                ' directly under this node.
                GetNode(iND)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)

        ' Display text "001|Main" yields "Main"; text without a separator is used whole after
        ' trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim((Split(e.Text, "|")(1)))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' The connection uses the .mdb path and the form's account server, and it is also kept in
        ' m_sConn for OnGetOption.
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , sUser, sPWD)
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If

        ' A single-bar progress is shared through TranPgr, with its total step count taken from
        ' clsProStep.
        pAvi = New CommLib.clsProgress((clsProgress.iProgressBarType.iOneBar), Me)
        mFormInfo.TranPgr = pAvi

        Dim mProStep = New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(mProStep.OnGetSetp)

        ' Every checked account is processed in tree order before OnTranBatchOK runs once at the
        ' end.
        Me.GetNode(TVItems)

        OnTranBatchOK()

    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the enabled export file type list contains the given type, compared after Val
        ' converts the enum.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRet As Boolean = False

        ' Period range and export settings are copied from base members so every step below reads
        ' the same values.
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bRet = False

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod minus BegPeriod plus one, so periods 1 through 3 give 3;
        ' if this file cannot be created, nothing else runs.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Ledger steps run only when financial export was chosen, and each runs only if its file
        ' type is enabled; AndAlso skips the call entirely otherwise.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function    '输出会计期间表
            iMaxProjectCount = 1
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function    '输出项目类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function    '输出项目信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function    '输出会计科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function    '输出总帐余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function    '输出总帐凭证
        End If

        ' OnExportOK is reached only when every enabled step returned True.
        mExportClass.OnExportOK()

        Return True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Always writes twelve monthly periods for CurYear, whatever period range was chosen.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False

        ' DISTINCT over constants gives exactly one row when cons has any rows and no rows when it
        ' is empty.
        sSql = "SELECT distinct 'C'"
        sSql &= ",'companys'"
        sSql &= " from cons"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        sSql = ""
        ' Each cons row becomes a project of type 'C', with conkey as its code and contract as its
        ' name.
        sSql &= " SELECT 'C'"
        sSql &= ",conkey"
        sSql &= ",contract"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from cons"
        sSql &= " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        sSql = "select subjkey"
        sSql &= ",subject"
        ' Columns are code, name, first code character, direction as 1 or -1, a project flag and
        ' the project type 'C' when iscon is 1.
        sSql &= ",left(subjkey,1)"
        sSql &= ",iif(direct = 1,1 ,-1)"
        sSql &= ",iif(iscon=1 , 1 , 0 )"
        sSql &= ",iif(iscon=1 , 'C' ,'' )"
        ' Parent code is the largest code that is a proper prefix of this one; for 100101 with 1
        ' and 1001 present, that gives 1001, because longer prefixes sort higher.
        sSql &= ",(SELECT iif(IsNull(MAX(subjkey)),'',MAX(subjkey)) FROM subj  WHERE b.subjkey LIKE subjkey + '%' and b.subjkey>subjkey)"
        ' Level is one more than the number of proper prefixes, so 100101 under 1 and 1001 is
        ' level 3; a top code counts 0 and gets 1.
        sSql &= ",(SELECT iif( count(*)=0 , 1 , count(*)+1)  FROM subj  WHERE b.subjkey LIKE subjkey + '%' and b.subjkey>subjkey)"
        ' Leaf flag is 1 when no other code starts with this code.
        sSql &= ",(SELECT iif( count(*)=0 , 1 , 0 ) FROM subj  WHERE subjkey LIKE b.subjkey  + '%' and subjkey>b.subjkey)"
        sSql &= " from subj b"
        sSql &= " order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        '启用账套启用期间之前的调整:不输出余额
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = False Then

            ' Each account and project pair gives opening plus debit minus credit; an opening of
            ' 100 with debits of 30 and credits of 10 gives 120.
            sSql = " select kmdm,xmdm1,sum(qcye)+sum(ljjf)-sum(ljdf),sum(qcsl) from "
            sSql &= " (select t1.subjkey as kmdm"
            sSql &= ",'' as xmdm1"
            ' Account-level openings come from sumer, limited to codes present in subj, and carry
            ' an empty project code.
            sSql &= ",t1.origm as qcye"
            sSql &= ",0 as ljjf,0 as ljdf"
            sSql &= ",0 as qcsl"
            sSql &= " from sumer t1,subj t2"
            sSql &= " where t1.subjkey=t2.subjkey"

            sSql &= " union all "
            sSql &= " select subjkey"
            sSql &= ",conkey"
            ' Project openings in conbill take dr or cr according to drcr.
            sSql &= ",iif( drcr=1 , dr , cr )"
            sSql &= ",0 as ljjf,0 as ljdf"
            sSql &= ",0"
            sSql &= " from conbill"
            ' When export starts after period 1, movements from earlier months of CurYear are
            ' added to the opening; with BegPeriod 4, months 1 to 3 are rolled in.
            If BegPeriod > 1 Then
                sSql &= " union all"
                sSql &= " select subjkey,'' as xmdm1,0 as qcye"
                ' The account-level total sums the net movement of the code and every code beneath
                ' it, multiplied by 1 when direct is '1' and by -1 otherwise, so 30 debit and 10
                ' credit give -20 on the other side.
                sSql &= " ,(select (sum(ljjf)-sum(ljdf))*(iif( t2.direct = '1' , 1 , -1 )) from (select subjkey,sum(iif( dr = null , 0 , dr )) as ljjf ,sum(iif( cr = null , 0 , cr )) as ljdf from credence where year(dat) = " & CurYear & " and mon<" & BegPeriod & " group by subjkey) a where subjkey LIKE t2.subjkey  + '%' and subjkey>=t2.subjkey)"
                sSql &= " ,0"
                sSql &= " ,0 as qcsl "
                sSql &= " from subj t2"
                sSql &= " union all"
                sSql &= " select t1.subjkey,conkey"
                sSql &= " ,0 as qcye"
                sSql &= " ,sum(iif( dr = null , 0 , dr ))*(iif( t2.direct = '1' , 1 , -1 ))"
                sSql &= " ,sum(iif( cr = null, 0 , cr ))*(iif( t2.direct = '1' , 1 , -1 ))"
                sSql &= " ,0"
                sSql &= " from credence t1"
                sSql &= " left join subj t2 on t1.subjkey=t2.subjkey"
                ' Only voucher lines with a non-blank project code feed the project-level rows, so
                ' these rows do not double the account-level totals above.
                sSql &= " where rtrim(conkey)<>'' and year(dat) = " & CurYear & " and mon<" & BegPeriod & ""
                sSql &= " group by t1.subjkey,t1.conkey,t2.direct"
            End If
            sSql &= " ) b "
            sSql &= "group by kmdm,xmdm1"
            sSql &= " order by 1,2"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then Exit Function
        End If
        ' The step is counted even when balances are skipped, keeping the progress total aligned.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        ' Output is positional; the leading NULL and the constant columns hold their slots in the
        ' voucher file layout.
        sSql = "SELECT NULL"
        sSql &= ",dat"
        sSql &= ",mon"
        sSql &= ",''"
        sSql &= ",num"
        sSql &= ",acce"
        sSql &= ",subjkey"
        sSql &= ",conkey"
        sSql &= ",[describe]"
        sSql &= ",dr"
        sSql &= ",cr"
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",chalker"

        sSql &= " from credence"
        sSql &= " where year(dat) = " & CurYear
        ' BETWEEN includes both ends, so periods 2 to 4 export months 2, 3 and 4.
        sSql &= " and mon between " & BegPeriod & " and " & EndPeriod
        ' Ordinal sorting resolves to mon, the empty constant, num and dat, so adding a column
        ' before these shifts the sort.
        sSql &= " order by 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' 处理表名：DBName.sTableName
    ''' </summary>
    ''' <param name="sTableName">原始表名</param>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String) As String
        ' For a name of "Main" and table "xt", the result is "Main.xt".
        Return xFormat(sZtName) & "." & sTableName
    End Function

    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSql As String = ""
        Dim sReturn As String = ""
        sSql = "select nr from " & fn_TBName("xt")
        ' Quotes in the key are doubled, so O'Brien becomes O''Brien inside the literal.
        sSql &= " where mc ='" & Replace(sKey, "'", "''") & "'"
        ' m_sConn is set only in iniTranPar, so this works only after an account has been prepared
        ' for transfer.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        ' GetValue runs the query twice, once to test for DBNull and once to read the value; a
        ' DBNull result gives an empty string.
        If IsDBNull(mFormInfo.MyP8Client.GetValue) = False Then
            sReturn = xFormat(mFormInfo.MyP8Client.GetValue)
        Else
            sReturn = ""
        End If

        OnGetOption = sReturn
    End Function
End Class
