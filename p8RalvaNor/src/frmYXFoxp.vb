' Reads one FoxPro DBF accounting file and exports its periods, accounts, balances and vouchers
' through the shared export class. OnLoadTree turns the chosen file into a tree node whose Tag is
' a DataRow. Selecting or checking that node stores the file path in mDBName, builds m_sConn from
' it and points mFormInfo.MyP8Client at it, so every later query runs against that file.
' OnTranProc creates the progress object pAvi, which every export step uses, and then starts one
' batch per checked account. OnMyTranProc runs the selected export steps in a fixed order and
' stops at the first failure.
Option Strict Off
Option Explicit On
Imports System.Data
Imports System.IO
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports p8Form.clsForm
Public Class frmYXFoxp
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the settings filled in by OnP8Start and the shared client whose ConnectionString is
    ''' replaced on every account switch.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account currently selected or being exported; column 2 holds the DBF path.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc and used by every OnTran step for stop checks and step counts; it is
    ''' Nothing until OnTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Year and period range start from the shared values; OnLoadPeriod overwrites the range with 1
    ''' to 12, and OnMyTranProc reloads all three before exporting.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_FoxProv
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed as the count argument to several exports; the shown code only ever sets it to 0, in
    ''' OnTranProjectType.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Full DBF path taken from column 2 of the account row, used as the database name when
    ''' building m_sConn.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' OnLoadYear reapplies this to the client, so it must be built before OnLoadYear runs.
    ''' </summary>
    Private m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '窗体初始化函数
        MyBase.OnP8Start(Nothing)

        ' Data comes from one local file picked with a *.dbf filter; only the financial export and
        ' the FoxPro database type are offered.
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "印信财务数据文件 (*.dbf)"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim retAL As New ArrayList

        Return retAL
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err1
        
        Exit Function


Err1:
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err1
        Dim retDT As DataTable = Nothing


Err1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' A single DBF file is one account set. Returns Nothing when the file is missing, and
    ''' OnLoadTree then leaves the tree empty.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim DT As DataTable = Nothing
        If Not File.Exists(sFile) Then
            Exit Function
        End If

        ' The table holds one row at most; OnLoadTree shows column 1 (file name without extension)
        ' as node text, and OnLoadTreeItem reads column 2 (full path) as the database name.
        DT = New DataTable
        With DT
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("ZtFile")
        End With
        If File.Exists(sFile) Then
            Dim vRow As DataRow = DT.NewRow
            vRow("ZtBh") = 1
            vRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            vRow("ZtFile") = sFile

            DT.Rows.Add(vRow)
        End If

        Return DT

    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim lBegYear As Integer
        Dim lEndYear As Integer
        On Error GoTo Err1

        ' An aggregate without grouping yields a single row holding the earliest year of rq in
        ' column 0 and the latest in column 1.
        Dim sSQL As String = "SELECT distinct min(year(rq)),max(year(rq))"
        sSQL += " FROM jzpzs "
        sSQL += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim DT As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' With no rows both years stay 0, and the base is still called with 0 and 0 after the
        ' message.
        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            lBegYear = DT.Rows(0).Item(0)
            lEndYear = DT.Rows(DT.Rows.Count - 1).Item(1)

        End If

        MyBase.OnLoadYear(lBegYear, lEndYear)
        Exit Function

Err1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The passed list is ignored: every account offers months 1 to 12, and these also overwrite
    ''' the form's BegPeriod and EndPeriod.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err1

        MyBase.OnLoadPeriod(Nothing)


        Dim iSolarYear As Integer
        Dim arrRet As New ArrayList
        iSolarYear = mFormInfo.iBegYear


        BegPeriod = 1
        EndPeriod = 12


        For vPeriod As Integer = BegPeriod To EndPeriod
            arrRet.Add(vPeriod)
        Next

        MyBase.OnLoadPeriod(arrRet)
        Exit Function

Err1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err1
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim DT As DataTable = Nothing
        m_sFile = sFile

        ' Account-style collection loads from mFormInfo.mAcctFile; otherwise the picked DBF
        ' becomes a single account through OnLoadDataFile.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            DT = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            DT = OnLoadDataFile(sFile)
        End If
        If IsNothing(DT) Then Exit Sub
        Dim vNode As TreeNode
        For I As Integer = 0 To DT.Rows.Count - 1
            ' Node text is column 1 and the Tag keeps the whole row; OnLoadTreeItem and GetNode
            ' recognise account nodes by that DataRow Tag.
            vNode = TVItems.Nodes.Add(DT.Rows(I)(1))
            vNode.Tag = DT.Rows(I)
        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub

Err1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only DataRow-tagged nodes are accounts; any other node jumps to Err1 and returns without
        ' touching the connection.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            ' With bolConWithServer the server comes from the stored account settings, otherwise
            ' from the IP, instance and port boxes; the database name is the DBF path in both
            ' cases.
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If


            ' The connection must be in place before OnLoadYear queries the file for its year
            ' range.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else
            GoTo Err1
        End If
        Exit Sub
Err1:

    End Sub
    ''' <summary>
    ''' Walks the tree depth first; e is late bound, so the TreeView on the first call and each
    ''' TreeNode in recursive calls both expose Nodes. Each checked leaf tagged with a DataRow is
    ''' exported through iniTranPar, and every other node is searched for such leaves, so a checked
    ''' parent is never exported itself.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each v As TreeNode In e.Nodes
            If v.Checked AndAlso v.Nodes.Count = 0 AndAlso _
                v.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(v)
            Else
                Call GetNode(v)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' Company name is the trimmed text after the first bar, e.g. "01 | Main Ledger" gives
        ' "Main Ledger" and "a|b|c" gives "b"; text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' Builds the connection the same way OnLoadTreeItem does, so each checked account is
        ' exported from its own file.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If


        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' One batch run per checked account, with the connection already switched to it.
        MyBase.OnTranBatch()

    End Function
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If

        ' pAvi must exist before GetNode starts the batches, since every export step reports to it
        ' and checks it for a stop.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim blnEnd As Boolean = False
        ' Year, range, export path and export selection are reloaded for every batch run,
        ' replacing the 1 to 12 set by OnLoadPeriod.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        blnEnd = False
        pAvi.xSetTipText("正在创建主文件...")


        ' The period count is the inclusive range, e.g. periods 1 to 12 give 12; a failed define
        ' file ends the run with False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, _
                                             BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If


        pAvi.xAddStep()


        ' Only selected file types run, in this order. A failing or stopped step returns False, so
        ' OnExportOK is reached only when every selected step succeeds.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If (CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)) Then '1.	会计期
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                ' OnTranProjectType resets iMaxProjectCount before OnTranProject reads it.
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()

        blnEnd = True
        Return blnEnd

    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQLCom As String = ""
        Dim blnEnd As Boolean = False

        blnEnd = False

        ' Always exports 12 monthly periods for CurYear, regardless of BegPeriod and EndPeriod.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' A stop requested on the progress window counts as failure and ends the run.
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        blnEnd = True

        Return blnEnd

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSQLCom As String = ""
        Dim blnEnd As Boolean = False
        blnEnd = False
        iMaxProjectCount = 0


        sSQLCom = ""
        ' No query is given for project types, and the count argument is fixed at 1.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQLCom, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        blnEnd = True
        Return blnEnd

    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQLCom As String = ""
        Dim blnEnd As Boolean = False
        blnEnd = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQLCom, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        blnEnd = True
        Return blnEnd

    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQLCom As String = ""
        Dim blnEnd As Boolean = False
        blnEnd = False


        ' The last three columns are the code's first character, a direction text of 1 for codes
        ' starting with 1 or 4 and -1 otherwise (e.g. 1001 gives 1, 2202 gives -1), and 0.
        sSQLCom = "select kma,kmm,left(kma,1),str(iif(left(kma,1)='1' or left(kma,1)='4',1,-1)),0 from kmk order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQLCom, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        blnEnd = True
        Return blnEnd

    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSQLCom As String = ""
        Dim blnEnd As Boolean = False
        blnEnd = False
        ' When OnIsZZGLBal holds, one query runs per period; otherwise a single query exports
        ' opening balances only.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For VPeriod As Integer = BegPeriod To EndPeriod
                sSQLCom = "select kma "
                sSQLCom += ", " & VPeriod
                ' Opening balance qcs is signed by the direction rule, e.g. 500 on code 2202
                ' becomes -500.
                sSQLCom += ",qcs *iif(left(kma,1)='1' or left(kma,1)='4',1,-1)"
                sSQLCom += ",0 "
                ' Period columns use two digits, e.g. period 3 reads j03 and d03.
                sSQLCom += ",j" & VPeriod.ToString("00")
                sSQLCom += ",d" & VPeriod.ToString("00")
                sSQLCom += ", 0"
                sSQLCom += ", 0"
                sSQLCom += " from kmk"
                sSQLCom += " order by 1"

                ' The flag is False for the first period and True for each later one; a failure or
                ' stop inside the loop ends the whole step.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQLCom, pAvi, (VPeriod > BegPeriod), 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped() Then
                    Exit Function
                End If
            Next
            ' The whole loop counts as one progress step.
            pAvi.xAddStep()
        Else

            sSQLCom = "select kma,qcs*iif(left(kma,1)='1' or left(kma,1)='4',1,-1),0 from kmk order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQLCom, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped() Then
                Exit Function
            End If
            pAvi.xAddStep()

        End If
        blnEnd = True
        Return blnEnd

    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQLCom As String = ""
        Dim blnEnd As Boolean = False
        blnEnd = False


        sSQLCom = "select '' "
        sSQLCom += ",rq"
        sSQLCom += ",1"
        sSQLCom += " ,''"
        sSQLCom += ",pzhm"
        sSQLCom += ",0"
        sSQLCom += ",kma"
        sSQLCom += ",zy"
        sSQLCom += ",jj"
        sSQLCom += ",dd"
        sSQLCom += ",0"
        sSQLCom += ",0"
        sSQLCom += ",name "
        sSQLCom += " from jzpzs "
        sSQLCom += " where kma<>''"
        ' Ordering by columns 2 to 5 sorts by rq and then pzhm, since columns 3 and 4 are
        ' constants.
        sSQLCom += " order by 2,3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQLCom, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        blnEnd = True

        Return blnEnd

    End Function

    ''' <summary>
    ''' Val turns the enum into a Double, and ArrayList.Contains compares with Equals, so only
    ''' Double entries of equal value match.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
