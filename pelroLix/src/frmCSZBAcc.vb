' Converts a folder of yearly Access account databases into the export files built by the shared
' export class. OnLoadDataFile lists each matching database beside the chosen file, and OnLoadTree
' shows one node per database. Each node keeps its data row in Tag, so selecting a node builds a
' connection string and loads the year and periods. OnTranProc walks the checked nodes, and each
' one goes through iniTranPar and OnTranBatch. OnMyTranProc writes the define file and then runs
' the enabled exports in a fixed order. The later exports use the connection string, progress
' object and period fields that the earlier steps set.
Imports CommLib.DBExpand
Imports CommLib.clsComm.eCollectStyle
Imports CommLib.clsExportTran


Public Class frmCSZBAcc
    Inherits p8Form.frmP8Form

    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Data row of the current database, with columns ZtBh, ZtName and ZtFile. It is set by
    ''' OnLoadTreeItem or iniTranPar, and OnLoadYear reads it.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Each export step reads it for a stop request and
    ''' advances it by one step.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Private lPeriodCount As Int32
    Private lDays As Int32
    ''' <summary>
    ''' These hold the values of the globals at construction. OnMyTranProc reads the globals again
    ''' before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = Nothing
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed as a count to the later exports. OnTranProjectType resets it to 0, so it keeps that
    ''' value once the project type export has run.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    Private m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs first with Nothing and runs again below, once mFormInfo holds the
        ' source settings for local Access files.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "ASCOWIN*.MDB"
        mFormInfo.DataFileCaption = "财神账表数据文件 (ASCOWIN*.MDB)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim alist As ArrayList = New ArrayList

        Return alist
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_

        Exit Function
Err_:

    End Function

    ''' <summary>
    ''' Used only when the collect style is ACCT_STYLE. Any error is shown in a message box.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        On Error GoTo Err_LoadAcct

        Dim dt As DataTable
        Return (dt)

Err_LoadAcct:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Builds one row for each database named like the chosen file in the same folder. It returns
    ''' Nothing when the chosen file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        If Not System.IO.File.Exists(sFile) Then Exit Function

        Dim dt As DataTable
        Dim vRow As DataRow
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("ZtFile")

        If System.IO.File.Exists(sFile) Then
            Dim i As Integer
            Dim sTmp As String = ""
            ' Dir's wildcards can match shorter names. The length check of 13 (7 + 2 + 4
            ' characters) keeps only names with exactly two characters in place of "??".
            sTmp = Dir(CommLib.clsFile.GetParentPath(sFile) & "\ASCOWIN??.mdb")
            Do While sTmp <> ""
                If System.IO.File.Exists(CommLib.clsFile.GetParentPath(sFile) & "\" & sTmp) And Len(sTmp) = 13 Then
                    vRow = dt.NewRow
                    ' The counter goes up for every Dir match, including rejected ones. So ZtBh
                    ' codes can skip numbers, but they never repeat.
                    vRow.Item("ZtBh") = i.ToString("0000")
                    ' The name without its extension is later read by OnLoadYear: its characters 8
                    ' and 9 are the two characters after "ASCOWIN".
                    vRow.Item("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sTmp)
                    vRow.Item("ZtFile") = CommLib.clsFile.GetParentPath(sFile) & "\" & sTmp
                    dt.Rows.Add(vRow)
                End If
                i = i + 1
                sTmp = Dir()
            Loop
        End If
        OnLoadDataFile = dt
    End Function

    ''' <summary>
    ''' Each database covers a single year. The start and end years are therefore the same:
    ''' characters nn of ZtName give the year 20nn. A name whose characters there are not digits
    ''' raises an error, which is shown in a message box.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)

        On Error GoTo Err_LoadYear

        Dim iSt As Integer = CInt("20" & Mid(vAcct.Item(1), 8, 2))

        Dim iE As Integer = CInt("20" & Mid(vAcct.Item(1), 8, 2))

        MyBase.OnLoadYear(iSt, iE)
        Exit Function

Err_LoadYear:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Always offers months 1 to 12. The base is called with Nothing first and then with the list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err_LoadPeriod

        MyBase.OnLoadPeriod(Nothing)

        Dim alist As ArrayList

        alist = New ArrayList
        Dim i As Integer
        For i = 1 To 12
            alist.Add(i)
        Next
        MyBase.OnLoadPeriod(alist)
        Exit Function

Err_LoadPeriod:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Fills the tree with one flat node per database. Each node shows ZtName and holds its data
    ''' row in Tag, and the first database is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err_LoadTree

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing

        m_sFile = sFile


        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.ACCT_STYLE Then
            dt = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If


        Dim n As TreeNode
        Dim i As Integer
        ' If loading failed and dt is Nothing, this raises an error, which goes to the handler
        ' below.
        For i = 0 To dt.Rows.Count - 1
            n = TVItems.Nodes.Add(dt.Rows(i).Item(1))
            n.Tag = dt.Rows(i)
        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub

Err_LoadTree:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Only nodes whose Tag holds a data row are handled. The ZtFile path is used as the database
    ''' name in the connection string. The server settings from mFormInfo are used when
    ''' bolConWithServer is set, and the text boxes are used otherwise.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' These calls come after vAcct is set, because OnLoadYear reads the year from it.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Searches the tree recursively. Each checked node with no children and a data row in Tag is
    ''' converted at once through iniTranPar, and every other node is searched further.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        ' For text such as "code | name", the part after the bar becomes the company name.
        ' Otherwise the whole text is used.
        If InStr(e.Text, "|") > 0 Then sCompanyName = Trim(Split(e.Text, "|")(1)) Else sCompanyName = Trim(e.Text)
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        ' The connection has to be set before OnTranBatch so that the export queries read this
        ' database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops at once if the input check fails. Then it creates the progress display, converts every
    ''' checked database, and finally calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim p As p8Form.clsProStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(p.OnGetSetp, 0)

        GetNode(TVItems)

        OnTranBatchOK()

    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolReturn As Boolean = False

        ' Takes fresh values from the globals for each database, because the fields keep older
        ' values.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolReturn = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1: months 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Each step runs only if its file type is enabled. The first step that fails or is stopped
        ' ends the method with False, so OnExportOK is not called.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True

    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sFields As String = ""
        Dim sSql As String

        OnTranPeriod = False

        ' Always exports 12 monthly periods for CurYear, whatever range was chosen.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranPeriod = True
    End Function


    Private Function OnTranProjectType() As Boolean


        Dim sFields As String = ""
        Dim sSql As String

        OnTranProjectType = False
        iMaxProjectCount = 0

        sSql = ""
        ' The empty query and a count of 1 are passed to the export class unchanged.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sFields As String = ""
        Dim sSql As String

        OnTranProject = False

        sSql = ""
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProject = True
    End Function


    Private Function OnTranAccount() As Boolean
        Dim sFields As String = ""
        Dim sSql As String

        OnTranAccount = False

        ' Combines subjects from Subject with codes used only in entryItem. The first digit of the
        ' code gives the category, and codes starting with 1 or 4 get direction 1 while all others
        ' get -1. For example, "1002" gives category "1" and direction "1", and "2202" gives "2"
        ' and "-1".
        sSql = "SELECT FSubjectCode"
        sSql = sSql & ",FSubjectName"
        sSql = sSql & ",left(FSubjectCode,1) "
        sSql = sSql & ",iif(left(FSubjectCode,1)='1' or left(FSubjectCode,1)='4','1','-1')"
        sSql = sSql & ",0"
        sSql = sSql & " FROM Subject"
        sSql = sSql & " Union all"
        sSql = sSql & " Select distinct FSubjectCode"
        sSql = sSql & " ,FDetailledgerSubName"
        sSql = sSql & " ,left(FSubjectCode,1)"
        sSql = sSql & " ,iif(left(FSubjectCode,1)='1' or left(FSubjectCode,1)='4','1','-1')"
        sSql = sSql & ",0"
        sSql = sSql & " FROM entryItem"
        sSql = sSql & " Where FSubjectCode not in(Select FSubjectCode from Subject)"
        sSql = sSql & " Order By 1"



        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sFields As String = ""
        Dim sSql As String
        Dim i As Integer

        OnTranGLBal = False

        ' In the per-period branch, a blank query is sent once for each month. From the second
        ' month on, the fifth argument is True.
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = " "
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "SELECT FSubjectCode"
            ' The opening balance is multiplied by the account direction. A code "2202" with an
            ' opening balance of 500 is written as -500.
            sSql = sSql & ",iif(left(FSubjectCode,1)='1' or left(FSubjectCode,1)='4',1,-1) * FOpeningBalanceMoney "
            sSql = sSql & ",0"
            sSql = sSql & " FROM Balance"
            ' Only the opening balances of the first chosen month are exported.
            sSql = sSql & " where FFinancialMonth=" & BegPeriod
            sSql = sSql & " ORDER BY 1"

            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()

        End If

        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sFields As String = ""
        Dim sSql As String

        OnTranGLVoucher = False

        ' Vouchers are built by joining each entry line to its header on both code and month, and
        ' then adding the entry type name. The first column is left NULL and the sixth is 0.
        sSql = " SELECT NULL"
        sSql = sSql & ",h.FDate"
        sSql = sSql & ",h.FFinancialMonth"
        sSql = sSql & ",t.FEntryTypeName"
        sSql = sSql & ",i.FEntryCode"
        sSql = sSql & ",0"
        sSql = sSql & ",i.FSubjectCode"
        sSql = sSql & ",i.FDiscribe"
        sSql = sSql & ",i.FDrMoney"
        sSql = sSql & ",i.FCrMoney"
        sSql = sSql & ",i.FDrQuantity"
        sSql = sSql & ",i.FCrQuantity"
        sSql = sSql & ",h.FMaker"
        sSql = sSql & " FROM ((entryheader  h inner join entryItem i on i.FEntryCode=h.FEntryCode and i.FFinancialMonth=h.FFinancialMonth)"
        sSql = sSql & " inner join entryType as t on h.FEntryTypeCode=t.FEntryTypeCode)"
        ' BETWEEN includes both ends: months 3 to 5 cover months 3, 4 and 5.
        sSql = sSql & " where h.FFinancialMonth between " & BegPeriod & " and " & EndPeriod & ""
        ' Sorts by month, then entry type name, then entry code.
        sSql = sSql & " order by 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' Checks whether the given export file type is in the enabled list of mclsExportFileType,
    ''' after converting it with Val.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean

        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
