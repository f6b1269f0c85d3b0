' Reads one Access .MDB accounting file and exports its periods, dimension types, dimension items,
' account chart, balances and vouchers through the shared export class. OnP8Start limits the form
' to one local MDB file with financial export. OnLoadTree adds one tree node per file row, and
' each node is tagged with a DataRow whose fourth column is the database path. Selecting a node
' builds the connection and loads its year and periods. OnTranProc walks the checked nodes, and
' each one resets the shared fields vAcct, mDBName and m_sConn before its batch runs. OnMyTranProc
' then writes each chosen file in a fixed order and stops at the first failure.
Imports SysProg
Imports CommLib
Imports CommLib.clsProgress
Imports PbPrjData = p8Form.PbDataBase.pbPrjData
Imports System.io
Imports CommLib.DBExpand
Imports VB = Microsoft.VisualBasic
Imports p8Form


Public Class frmZBCWAcc
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client runs every query in this form against
    ''' m_sConn.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The row tagged on the current node: column 2 holds the year and column 3 the database file
    ''' path.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. Every export step checks its xStoped flag and advances it with
    ''' xAddStep, so OnTranProc must run before OnMyTranProc.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount, lDays As Integer

    ''' <summary>
    ''' These start from the shared values and are read again from them at the start of
    ''' OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Passed as the dimension-slot count to the exports of items, accounts, balances and vouchers.
    ''' Three matches the DEP, CON and HUM groups used in the queries.
    ''' </summary>
    Private iMaxProjectCount As Integer = 3
    Private mDBName As String = ""
    ''' <summary>
    ''' Rebuilt whenever a node is selected and for each node converted.
    ''' </summary>
    Private m_sConn As String

    ''' <summary>
    ''' Calls the base first with Nothing and then with the filled settings. Those settings allow
    ''' only a local file, the financial export and the Access database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.MDB"
        mFormInfo.DataFileCaption = "正保数据文件 (*.MDB)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim lResult As New ArrayList
        Return lResult
    End Function

    ''' <summary>
    ''' Auto search is not supported here; it returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function
    ''' <summary>
    ''' Gives back Nothing for every input. On an error it shows the message and also returns
    ''' Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As System.Data.DataTable
        On Error GoTo L0
        Dim pData As System.Data.DataTable = Nothing


        Return pData
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '
    Private Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable
        ' Builds a one-row table for the chosen file, or returns Nothing when the file does not
        ' exist.
        Dim mTv As DataTable
        Dim mRow As DataRow
        If IO.File.Exists(sFile) = False Then
            Exit Function
        End If
        mTv = New DataTable
        mTv.TableName = "AcctData"
        mTv.Columns.Add("ZtBh")
        mTv.Columns.Add("ZtName")
        mTv.Columns.Add("ZtYear")
        mTv.Columns.Add("ZtFile")
        If IO.File.Exists(sFile) Then
            ' The file name without its extension. For example, with a 10-character name, ZtName
            ' is Substring(1,5) and ZtYear is Substring(6,4).
            Dim aFile As String = clsComm.xGetFileNameWOExt(sFile)
            mRow = mTv.NewRow
            mRow("ZtBh") = 1
            ' The name starts at the second character of the file name, and the year is its last
            ' four characters. A file name shorter than five characters makes Substring throw.
            mRow("ZtName") = aFile.Substring(1, Len(aFile) - 5)
            mRow("ZtYear") = aFile.Substring(Len(aFile) - 4, 4)
            mRow("ZtFile") = sFile
            mTv.Rows.Add(mRow)
        End If
        Return mTv
    End Function

    ''' <summary>
    ''' The arguments are ignored. The base is cleared with 0,0 and then given the node's year as
    ''' both start and end, so only one year is offered. A year value that cannot be converted to
    ''' Integer goes to the message box. vAcct must already be set by OnLoadTreeItem.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        Dim y1 As Integer = vAcct(2)
        Dim y2 As Integer = vAcct(2)
        MyBase.OnLoadYear(y1, y2)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The argument is ignored. The base period list is cleared first and then filled with every
    ''' distinct voucher month found in the credence table. If no rows come back, a message is shown
    ''' and the base receives an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim mSql As String
        Dim mData As DataTable = Nothing
        Dim mDataPeriod As DataTable = Nothing
        Dim mPeriod As New ArrayList

        CurYear = mFormInfo.iBegYear
        '开始, current selected year,老系统
        mSql = "Select distinct mon"
        mSql = mSql & " from credence"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSql
        mData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mData) = True OrElse mData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("正保财务软件当前期间信息丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To mData.Rows.Count - 1
                mPeriod.Add(mData.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(mPeriod)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Clears the tree and adds one top-level node per row, with the text from column 1 and the tag
    ''' set to the whole row. It then selects the first node. If no table is returned, the loop
    ''' raises an error and the handler shows it.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim pData As System.Data.DataTable = Nothing

        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then
            pData = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            pData = OnLoadDataFile(sFile)
        End If

        Dim tn As TreeNode
        For i As Integer = 0 To pData.Rows.Count - 1
            tn = TVItems.Nodes.Add(pData.Rows(i).Item(1))
            tn.Tag = pData.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub



    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled. The server settings come from mFormInfo when
    ''' bolConWithServer is set, and from the IP, instance and port boxes otherwise. The year is
    ''' loaded before the periods, and both rely on the vAcct and m_sConn values set here.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(3)
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", _
                                  mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, _
                                  mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub


#Region "转换"
    ''' <summary>
    ''' Walks the tree depth-first. A checked node with no children and a DataRow tag is converted
    ''' at once; any other node is searched recursively. The result is True only when a direct child
    ''' of e matched, because results from the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim tn As TreeNode
        For Each tn In e.Nodes
            If tn.Checked = True AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tn)
            Else
                GetNode(tn)
            End If
        Next
    End Function
    ''' <summary>
    ''' Makes this node the current one for the export. The company name is the trimmed text after
    ''' the first "|", so "01 | Name" gives "Name" and "a|b|c" gives "b". Without a "|", the whole
    ''' text is used.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", _
                              mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, _
                              mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops if the input check fails. Otherwise it creates one progress bar, shares it through
    ''' TranPgr and sets its step count. It then converts the checked files one after another, all
    ''' on the same bar, before OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi
        Dim pStep As New clsProStep(Me)

        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''',输出导出文件
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        ' Reloads period, year, path and export choices from the shared values, so each file uses
        ' the current selections.
        Dim bolFound As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolFound = False

        '建主文件
        pAvi.xSetTipText("正在创建主文件...")


        ' The define file is written first. The period count is EndPeriod - BegPeriod + 1, so
        ' periods 1 to 12 give 12. A failure here returns without writing anything else.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        '时间
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            '科目

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                ' iMaxProjectCount starts at 3 where it is declared and is set again here.
                If Not OnTranProjectType() Then Exit Function
            End If

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Passes empty SQL, so the period file's content is left to xExport_ToFile. Like the other
    ''' steps, it returns False on a failed export or a user stop, and it advances the progress only
    ''' on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        sSQL = ""

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod,
                                       mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 3

        ' Each branch returns one constant row per table row, and UNION folds duplicates into one
        ' row per type. A table with no rows adds no type at all.
        sSQL = "Select 'DEP','部门' from dep"
        sSQL = sSQL & " union Select 'CON','往来' from cons"
        sSQL = sSQL & " union Select 'HUM','人员' from hum"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType,
                                       mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function




    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False


        ' Columns are the type code, key, name, an empty field and two 1s. UNION also drops any
        ' repeated rows.
        sSQL = "Select 'DEP', depkey,dep,'',1,1 from dep"
        sSQL = sSQL & " union Select 'CON', conkey,contract,'',1,1 from cons"
        sSQL = sSQL & " union Select 'HUM', humkey,name,'',1,1 from hum"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject,
                                       mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '科目结构
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "Select subjkey"
        sSQL = sSQL & " ,subject"
        sSQL = sSQL & " ,typ"
        sSQL = sSQL & " ,iif(direct=1,1,-1)"

        sSQL = sSQL & " ,isdep+iscon+ishum"
        sSQL = sSQL & " ,iif(isdep=1,'DEP','')"
        sSQL = sSQL & " ,iif(iscon=1,'CON','')"
        sSQL = sSQL & " ,iif(ishum=1,'HUM','')"
        sSQL = sSQL & " from subj "
        sSQL = sSQL & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount,
                                       mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        ' With per-period balances, each period from BegPeriod to EndPeriod is exported with SQL
        ' of a single space. The append flag is false only for the first period, so periods 3 to 5
        ' write period 3 fresh and append 4 and 5. The whole loop counts as one progress step.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod Step 1
                sSQL = " "
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                               mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped = True Then
                    Exit Function
                End If
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise, one balance row per account is taken from origm, with three empty
            ' dimension fields and a trailing 0.
            sSQL = "select subjkey"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",origm"
            sSQL = sSQL & ",0 "
            sSQL = sSQL & " from subj"
            sSQL = sSQL & " order by 1 "
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                       mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If
        OnTranGLBal = True


    End Function

    ''' <summary>
    ''' Exports the vouchers in the period range, sorted by month, type name and number. The left
    ''' join keeps vouchers that have no matching type row, with an empty type. The first column is
    ''' empty and two zero columns come before the recorder.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = "Select ''"
        sSQL = sSQL & ",c.dat"
        sSQL = sSQL & ",c.mon"
        sSQL = sSQL & ",t.typ"
        sSQL = sSQL & ",c.num"
        sSQL = sSQL & ",c.acce"
        sSQL = sSQL & ",subjkey"
        sSQL = sSQL & ",depkey"
        sSQL = sSQL & ",conkey"
        sSQL = sSQL & ",humkey"
        sSQL = sSQL & ",[describe]"

        sSQL = sSQL & ",c.dr"
        sSQL = sSQL & ",c.cr"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",recorder "
        sSQL = sSQL & " from credence c "
        sSQL = sSQL & " left join typ t on c.typ=t.typkey"
        sSQL = sSQL & " where c.mon between " & BegPeriod & " and " & EndPeriod

        sSQL = sSQL & " order by 3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher,
                                       mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
#End Region

    ''' <summary>
    ''' True when the list of chosen export types holds this type's value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return (mclsExportFileType.mArrExportFileType.Contains(Val(i)))
    End Function

End Class
