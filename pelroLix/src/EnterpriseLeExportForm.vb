' Exports one year of a locally stored FoxPro accounting data set into the program's export files.
' OnP8Start limits the base form to a local FoxPro source and financial export only. OnLoadTree
' turns the chosen directory into a single account node, and selecting that node sets the
' connection, year and periods. OnTranProc walks the checked account nodes through GetNode and
' iniTranPar, which point the shared client at that data and call OnTranBatch. OnMyTranProc then
' writes the define file and runs each selected part in a fixed order, building FoxPro SQL over
' tables named kjkm, zzrb and kjzb plus CurYear, and sharing CurYear, BegPeriod, EndPeriod,
' sExportPath and pAvi as fields.
Imports CommLib
Imports p8Form
Imports SysProg
Imports System.IO

Public Class EnterpriseLeExportForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its eDataBaseType also picks the
    ''' connection-string format in every xGetConntionString call here.
    ''' </summary>
    Dim mFormInfo As clsForm = New clsForm
    Dim m_vBegDate() As Date
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    Dim vAcct As DataRow
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Last path given to OnLoadDataFile, passed again as the second path when OnLoadTreeItem and
    ''' iniTranPar rebuild the connection.
    ''' </summary>
    Private dataFilePath As String
    ''' <summary>
    ''' Only created in OnTranProc, so the part exporters that call xSetTipText, xAddStep and
    ''' xStoped on it need OnTranProc to have run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private m_dbArr() As ArrayList = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' Suffix of every table name in the SQL below, e.g. 2015 gives kjkm2015; it is set in turn by
    ''' OnLoadDataFile, OnLoadPeriod and OnMyTranProc, and the last of these wins.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer

    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, balance and voucher exports that
    ''' run after it.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter, used as the For variable in OnTranGLBal.
    ''' </summary>
    Dim i As Integer
    Dim s As String
    Private sBegPeriod As String
    Private m_sDriver As String

    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private sSpath As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs twice: first with Nothing, then at the end with the filled settings.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_FoxProv
        m_DataBaseType = mFormInfo.eDataBaseType
        mFormInfo.DataUsePath = True
        mFormInfo.DataFileCaption = "企业乐数据文件"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err_handle
        Dim htSQL As New Hashtable
        Dim arrResultTemp As New ArrayList
        Dim sql As String = ""

        Return arrResultTemp
err_handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_handle
        Dim blnResult As Boolean = False
        Dim sUser As String = StartPara
        Exit Function

err_handle:
        Return blnResult
    End Function


    ''' <param name="sFile">account data file</param>
    ''' <returns>datatable accounts list</returns>
    ''' <remarks>load account data list</remarks>
    Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_handle
        ' Gives the error path an empty table to return instead of Nothing.
        OnLoadAcctFile = New DataTable
        Return Me.OnLoadDataFile(sFile)

err_handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcctFile
    End Function

    ''' <param name="sFile">accout data file</param>
    ''' <returns>datatable accounts list</returns>
    ''' <remarks>load account data list</remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tmpData As New DataTable
        ' Reset so that a path that is not an existing directory leaves no year for OnLoadYear to
        ' offer.
        CurYear = 0
        Me.dataFilePath = sFile
        ' Built from sFile as passed, before the empty-path fallback below is applied.
        Me.m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, clsFile.GetParentPath(sFile), "", "", "", "", "", "", "", "")
        Dim dr As DataRow

        ' Column order matters: OnLoadTree reads index 7 (DispName), OnLoadTreeItem reads index 3
        ' (DBName), and iniTranPar reads indexes 2 (Path) and 3.
        tmpData.TableName = "AcctData"
        tmpData.Columns.Add("ZtBh")
        tmpData.Columns.Add("ZtName")
        tmpData.Columns.Add("Path")
        tmpData.Columns.Add("DBName")
        tmpData.Columns.Add("DBType")
        tmpData.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tmpData.Columns.Add("UID")
        tmpData.Columns.Add("PWD")
        tmpData.Columns.Add("DispName")

        ' An empty path falls back to the data file already set on the form settings.
        If sFile = "" Then
            sFile = Me.mFormInfo.DataFile
        End If

        ' Only an existing directory yields a row; any other path returns an empty table, so the
        ' tree stays empty.
        If System.IO.Directory.Exists(sFile) Then
            dr = tmpData.NewRow
            ' The directory holds one account set, so it gets the fixed number 0001.
            dr.Item("ZtBh") = "0001"
            dr.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            dr.Item("Path") = clsFile.GetParentPath(sFile)
            dr.Item("DBName") = sFile
            dr.Item("DBType") = Me.m_DataBaseType
            dr.Item("UID") = Me.txtUID.Text
            dr.Item("PWD") = Me.txtPWD.Text
            dr.Item("DispName") = clsComm.xGetFileNameWOExt(sFile)

            tmpData.Rows.Add(dr)
            ' Year is the last four characters of the parent path: a parent ending in 2015 gives
            ' 2015, while one ending in "data" gives Val("data") = 0, so no year is offered.
            CurYear = Val(Microsoft.VisualBasic.Right(clsFile.GetParentPath(sFile), 4))
        End If

        Return tmpData

    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_handle
        ' With no year found, the range 9999 to 0 has its start after its end.
        Dim iBegYear As Integer = 9999
        Dim iLastYear As Integer = 0
        If CurYear > 0 Then
            iBegYear = CurYear
            iLastYear = CurYear
        End If
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
err_handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim aPerid As ArrayList = New ArrayList

        ' Replaces the year taken from the path with the begin year held in the form settings.
        CurYear = mFormInfo.iBegYear
        ' Always offers monthly periods 1 to 12; the arrPeriod argument is not read.
        For iPerid As Integer = 1 To 12
            aPerid.Add(iPerid)
        Next
        MyBase.OnLoadPeriod(aPerid)
    End Function


    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_handle
        Me.m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim tmpDt As DataTable = Nothing
        ' vData is taken as the data path; each row becomes a root node with DispName as text and
        ' the DataRow as Tag, which OnLoadTreeItem and GetNode both test.
        tmpDt = OnLoadDataFile(CType(vData, String))

        Dim iNode As TreeNode

        For i As Integer = 0 To tmpDt.Rows.Count - 1
            iNode = Me.TVItems.Nodes.Add(tmpDt.Rows(i).Item(7))
            iNode.Tag = tmpDt.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
err_handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)

            ' Here both mDBName and sSpath come from DBName (index 3), while iniTranPar takes
            ' mDBName from Path (index 2).
            mDBName = vAcct.Item(3)
            sSpath = vAcct.Item(3)

            txtCustName.Text = e.Text
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sSpath, dataFilePath, _
                                                    "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

            ' Order matters: OnLoadPeriod runs last and resets CurYear to mFormInfo.iBegYear.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    ''' <summary>
    ''' e is late bound, so it can be the TreeView itself or a TreeNode, since both expose Nodes;
    ''' the result is True only when a checked leaf sits directly under e, and results of the
    ''' recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim rtnValue As Boolean
        For Each iNode As TreeNode In e.Nodes
            ' Each checked leaf whose Tag is a DataRow is exported at once; every other node,
            ' checked or not, is searched further.
            If iNode.Checked AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType Is GetType(DataRow) Then
                rtnValue = True
                Me.iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
        Return rtnValue
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)

        mDBName = vAcct.Item(2)
        sSpath = vAcct.Item(3)
        If InStr(e.Text, "|") > 0 Then
            ' Takes the trimmed text after the first "|": "0001 | Shop | x" gives "Shop"; text
            ' without "|" is used whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        ' Unlike OnLoadTreeItem, no user or password is passed, and the result becomes the shared
        ' client's connection used by every export query.
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sSpath, Me.dataFilePath, "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' When the input check fails, nothing is exported.
        If OnCheckInput() = False Then
        Else

            pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
            mFormInfo.TranPgr = pAvi

            Dim clsStep As New clsProStep(Me)
            ' The step count comes from clsProStep; each finished part advances one step with
            ' xAddStep.
            pAvi.xSetProgressStep(clsStep.OnGetSetp, 0)

            '循环每个账套导出
            GetNode(Me.TVItems)


            ' Called once after all checked accounts have been processed.
            OnTranBatchOK()
        End If
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Membership test against the selected file types, letting OnMyTranProc skip any part not
        ' chosen.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing
        ' Copies the year, period range, export path and export info from the base form into the
        ' fields that the part exporters read.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' Period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()


        ' A failing part below stops the parts after it, and False is returned.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not Me.OnTranPeriod() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not Me.OnTranProject() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not Me.OnTranAccount() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not Me.OnTranGLBal() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not Me.OnTranGLVoucher() Then Exit Function
            End If
        End If

        ' Reached only when every selected part succeeded.
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever range was selected; the empty SQL
        ' leaves the content to the export class.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, _
                                      0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' Checked after a successful write, so a cancel from the progress bar makes the part
        ' return False and stops OnMyTranProc.
        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        ' Leaves the later account, balance and voucher exports with a value of 0.
        iMaxProjectCount = 0
        OnTranProjectType = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function


    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False
        ' kmfx 1 rows get direction 1 and kmfx 2 rows get -1; rows with any other kmfx are left
        ' out, and the third column is the first character of the code, e.g. 1001 gives 1.
        sSQL = "SELECT kmdm"
        sSQL = sSQL & ",kmmc"
        sSQL = sSQL & ",left(kmdm,1)"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM kjkm" & CurYear
        sSQL = sSQL & " WHERE kmfx = 1"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " SELECT kmdm"
        sSQL = sSQL & ",kmmc"
        sSQL = sSQL & ",left(kmdm,1)"
        sSQL = sSQL & ",-1"
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM kjkm" & CurYear
        sSQL = sSQL & " WHERE kmfx = 2"
        ' Sorting by code puts a parent code such as 1001 before its children such as 100101.
        sSQL = sSQL & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False

        ' The flag from clsFormExpand picks between one balance file per period and a single
        ' opening balance at BegPeriod.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For Me.i = BegPeriod To EndPeriod '期间
                sSQL = "SELECT a.kmdm"
                sSQL = sSQL & "," & Me.i
                If Me.i = 1 Then
                    ' The signed balance is debit minus credit for kmfx 1 and credit minus debit
                    ' otherwise: opening debit 500 and credit 100 on a kmfx 1 account gives 400.
                    sSQL = sSQL & ",(a.jfye - a.dfye) * (iif(b.kmfx = 1,1,-1))"
                Else
                    ' Later periods add the net movement of all earlier vouchers: with 200 debit
                    ' and 50 credit before period 3, the 400 above becomes 550.
                    sSQL = sSQL & ",(a.jfye - a.dfye) * (iif(b.kmfx = 1,1,-1)) + " & "(IIF(c.jffs <> 0,c.jffs,0) - IIF(c.dffs <> 0,c.dffs,0)) * (iif(b.kmfx = 1,1,-1))"
                End If
                sSQL = sSQL & ",0"
                sSQL = sSQL & ",d.bqjffs"
                sSQL = sSQL & ",d.bqdffs"
                sSQL = sSQL & ",0"
                sSQL = sSQL & ",0"
                sSQL = sSQL & " FROM (SELECT a.kmdm"
                sSQL = sSQL & ",SUM(b.rmbncjf) AS jfye"
                sSQL = sSQL & ",SUM(b.rmbncdf) AS dfye"
                sSQL = sSQL & " FROM kjkm" & CurYear & " a"
                ' The LIKE prefix join rolls every sub-account into its parent, so 1001 sums the
                ' rows for 1001, 100101 and so on.
                sSQL = sSQL & " LEFT JOIN zzrb" & CurYear & " b ON RTRIM(b.kmdm) LIKE RTRIM(a.kmdm) + '%'"
                sSQL = sSQL & " GROUP BY a.kmdm) a"
                sSQL = sSQL & " LEFT JOIN kjkm" & CurYear & " b ON a.kmdm = b.kmdm"
                If Me.i <> 1 Then
                    sSQL = sSQL & " LEFT JOIN (SELECT a.kmdm"
                    sSQL = sSQL & ",SUM(b.jffs) AS jffs"
                    sSQL = sSQL & ",SUM(b.dffs) AS dffs"
                    sSQL = sSQL & " FROM kjkm" & CurYear & " a"
                    sSQL = sSQL & " LEFT JOIN (SELECT kmdm"
                    sSQL = sSQL & ",sum(pzjf) AS jffs"
                    sSQL = sSQL & ",sum(pzdf) AS dffs"
                    sSQL = sSQL & " FROM kjzb" & CurYear
                    ' Only vouchers from periods before the current one; VAL turns the text period
                    ' into a number.
                    sSQL = sSQL & " where val(pzqj) < " & Me.i & "  group by kmdm)"
                    sSQL = sSQL & " b ON RTRIM(b.kmdm) like RTRIM(a.kmdm) + '%'"
                    sSQL = sSQL & " GROUP BY a.kmdm) c ON a.kmdm = c.kmdm"
                End If
                sSQL = sSQL & " LEFT JOIN (SELECT a.kmdm,b.bqjffs,b.bqdffs FROM kjkm" & CurYear & " a"
                ' Current-period debit and credit totals, rolled up by code prefix in the same
                ' way, fill the fifth and sixth columns.
                sSQL = sSQL & " LEFT JOIN " & "(SELECT kmdm,SUM(pzjf) as bqjffs,SUM(pzdf) as bqdffs FROM kjzb" & CurYear & " WHERE VAL(pzqj) = " & Me.i & " GROUP BY kmdm) b"
                sSQL = sSQL & " ON RTRIM(b.kmdm) LIKE RTRIM(a.kmdm) + '%') d ON a.kmdm = d.kmdm"

                sSQL = sSQL & " ORDER BY 1"

                ' The flag passed here is False only for the first period of the range and True
                ' for every later one.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then
                    Exit Function
                End If
            Next

        Else
            sSQL = "SELECT a.kmdm"
            ' Same opening-balance formula, computed once for BegPeriod, with one zero column
            ' after the balance.
            If BegPeriod = 1 Then
                sSQL = sSQL & ",(a.jfye - a.dfye) * (iif(b.kmfx = 1,1,-1))"
            Else
                sSQL = sSQL & ",(a.jfye - a.dfye) * (iif(b.kmfx = 1,1,-1)) + " & "(IIF(c.jffs <> 0,c.jffs,0) - IIF(c.dffs <> 0,c.dffs,0)) * (iif(b.kmfx = 1,1,-1))"
            End If
            sSQL = sSQL & ",0"
            sSQL = sSQL & " FROM (SELECT a.kmdm"
            sSQL = sSQL & ",SUM(b.rmbncjf) AS jfye"
            sSQL = sSQL & ",SUM(b.rmbncdf) AS dfye"
            sSQL = sSQL & " FROM kjkm" & CurYear & " a"
            sSQL = sSQL & " LEFT JOIN zzrb" & CurYear & " b ON RTRIM(b.kmdm) LIKE RTRIM(a.kmdm) + '%'"
            sSQL = sSQL & " GROUP BY a.kmdm) a"
            sSQL = sSQL & " LEFT JOIN kjkm" & CurYear & " b ON a.kmdm = b.kmdm"
            If BegPeriod <> 1 Then
                sSQL = sSQL & " LEFT JOIN (SELECT a.kmdm"
                sSQL = sSQL & ",SUM(b.jffs) AS jffs"
                sSQL = sSQL & ",SUM(b.dffs) AS dffs"
                sSQL = sSQL & " FROM kjkm" & CurYear & " a"
                sSQL = sSQL & " LEFT JOIN (SELECT kmdm"
                sSQL = sSQL & ",sum(pzjf) AS jffs"
                sSQL = sSQL & ",sum(pzdf) AS dffs"
                sSQL = sSQL & " FROM kjzb" & CurYear
                sSQL = sSQL & " where val(pzqj) < " & BegPeriod & "  group by kmdm)"
                sSQL = sSQL & " b ON RTRIM(b.kmdm) like RTRIM(a.kmdm) + '%'"
                sSQL = sSQL & " GROUP BY a.kmdm) c ON a.kmdm = c.kmdm"
            End If

            sSQL = sSQL & " ORDER BY 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
        End If


        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""

        OnTranGLVoucher = False

        sSQL = "SELECT '' "
        ' Reformats an eight-character YYYYMMDD date: 20150307 becomes 2015-03-07.
        sSQL = sSQL & ",LEFT(a.pzrq,4) + '-' + RIGHT(LEFT(a.pzrq,6),2) + '-' + RIGHT(a.pzrq,2)"
        sSQL = sSQL & ",a.pzqj"
        sSQL = sSQL & ",a.pzlx"
        sSQL = sSQL & ",a.pzbh"
        sSQL = sSQL & ",a.pzfj"
        sSQL = sSQL & ",a.kmdm"
        sSQL = sSQL & ",a.pzzy"
        sSQL = sSQL & ",a.pzjf"
        sSQL = sSQL & ",a.pzdf"
        ' Quantity goes to the debit column for kmfx 1 and to the credit column for kmfx 2; for
        ' any other kmfx, both columns are 0.
        sSQL = sSQL & ",IIF(b.kmfx = 1,a.pzsl,0) AS jfsl"
        sSQL = sSQL & ",IIF(b.kmfx = 2,a.pzsl,0) AS dfsl"
        sSQL = sSQL & ",pzlr"
        sSQL = sSQL & " FROM kjzb" & CurYear & " a"
        sSQL = sSQL & " LEFT JOIN kjkm" & CurYear & " b ON a.kmdm = b.kmdm"
        sSQL = sSQL & " WHERE VAL(a.pzqj) BETWEEN " & BegPeriod & " AND " & EndPeriod
        ' Rows are ordered by period, then date, then voucher number.
        sSQL = sSQL & " ORDER BY 3,2,5"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Only SQL Server names are qualified with mDBName; an alias is appended after a space,
        ' e.g. kjkm2015 with a gives "kjkm2015 a".
        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName

        Else

            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

        Return fn_TBName
    End Function

End Class
