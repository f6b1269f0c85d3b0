' Collects financial data from an Access .mdb ledger file and writes it to export files through
' the shared export class. Choosing a file builds a one-row account table shown as a tree node,
' and selecting that node builds the connection string and reads the years and months found in the
' voucher table pzGL. On transfer, checked account leaf nodes are walked, and each one repoints
' the client connection and calls the base batch step. OnMyTranProc writes the definition file,
' then the period, project type, project, account, balance and voucher files in that order, each
' only if its type is selected, and stops at the first failure or user stop. The progress object
' pAvi and the connection string m_sConn are shared across these methods, and pAvi is only created
' in OnTranProc.
Option Strict Off
Option Explicit On

imports System.drawing
imports p8Form
imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsExportTran

Public Class frmSZCWAcc
    Inherits p8Form.frmP8Form
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as Access and is overwritten from mFormInfo each time OnLoadTree runs; OnLoadDataFile
    ''' stores it in the DBType column.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access

    Dim iExportInfo As ArrayList = mArrExportInfo


    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the count argument by the project, account,
    ''' balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    Dim m_sConn As String

    ''' <summary>
    ''' Calls the base once with Nothing and again with the filled form info. The form info sets up
    ''' collection from a local file, the financial export only, the Access type and a "*.mdb" file
    ''' filter.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer(0) {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer(0) {CommLib.DBExpand.eDataBaseType.eDB_Access}

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件(*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim MyArr As New Hashtable
        Dim AllPrs As New ArrayList

        OnP8Search = AllPrs

    End Function

    ''' <summary>
    ''' Always returns False, because the error handler leaves the default result unchanged.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHand

        OnAutoSearch = False

        Exit Function
ErrHand:

    End Function

''' <summary>
''' Returns Nothing when the file is missing; otherwise returns a table with exactly one account
''' row.
''' </summary>
Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
    OnLoadDataFile = Nothing
    Dim dt As DataTable = Nothing
    If IO.File.Exists(sFile) = False Then
        Exit Function
    End If


    Dim r As DataRow
    dt = New DataTable
    'AcctData 包含帐套信息
    '
    dt.TableName = "AcctData"
    dt.Columns.Add("ZtBh") '001
    dt.Columns.Add("ZtName") '名称
    dt.Columns.Add("Database") '001.mdb
    dt.Columns.Add("ServerName") '服务器名称,
    dt.Columns.Add("DBType", GetType(CommLib.DBExpand.eDataBaseType)) '数据库类型
    dt.Columns.Add("DispName") '界面显示名称


    If IO.File.Exists(sFile) Then
        r = dt.NewRow
        r("ZtBh") = "001"
        ' For "C:\d\ledger.mdb" this gives ZtName "ledger", and DispName below becomes
        ' "001ledger".
        r("ZtName") = xGetFileNameWOExt(sFile)
        ' Column 2 keeps the full file path, which OnLoadTreeItem and iniTranPar read back as the
        ' database name.
        r("Database") = sFile
        r("ServerName") = cobServer.Text
        r("DBType") = m_DataBaseType
        r("DispName") = "001" & xGetFileNameWOExt(sFile)
        dt.Rows.Add(r)
    End If

    OnLoadDataFile = dt

End Function

Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
    MyBase.OnLoadYear(0, 0)

    Dim dt As DataTable
    Dim sd As Integer
    Dim Ed As Integer
    Dim Sql As String

    On Error GoTo ErrHand

    Sql = "select distinct year from pzGL order by 1"
    mFormInfo.MyP8Client.CommandText = Sql
    dt = mFormInfo.MyP8Client.GetDataTable()
    If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
        CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
    Else
        ' The years come sorted, so the first row gives the start year and the last row the end
        ' year; with no rows both stay 0 and the base still gets (0, 0).
        sd = dt.Rows(0)(0)
        Ed = dt.Rows(dt.Rows.Count - 1)(0)
    End If


    MyBase.OnLoadYear(sd, Ed)


    Exit Function

ErrHand:

    CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

End Function

''' <summary>
''' Lists the distinct months of mFormInfo.iBegYear and also stores that year in CurYear until
''' OnMyTranProc reloads it from the global. If no month is found, the message box is shown and an
''' empty list still goes to the base.
''' </summary>
Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
    MyBase.OnLoadPeriod(Nothing)

    Dim arr As New ArrayList
    Dim sr As Long
    Dim Er As Long
    Dim Sql As String = ""
    Dim i As Integer

    sr = 0
    Er = 0
    CurYear = mFormInfo.iBegYear

    Sql = "select distinct month"
    Sql = Sql & " From pzGL "
    Sql = Sql & " where "
    Sql = Sql & " year=" & xFormat(CurYear, iDataFormat.iInteger, Nothing, 0)      '区分账套


    ' Reapplies the connection string stored by the last account selection before the query runs.
    mFormInfo.MyP8Client.ConnectionString = m_sConn
    mFormInfo.MyP8Client.CommandText = Sql
    Dim dtPeriod As DataTable = mFormInfo.MyP8Client.GetDataTable()
    If IsNothing(dtPeriod) = True OrElse dtPeriod.Rows.Count = 0 Then
        CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
    Else
        For i = 0 To dtPeriod.Rows.Count - 1
            arr.Add(dtPeriod.Rows(i)(0))
        Next
    End If

    MyBase.OnLoadPeriod(arr)

End Function

''' <summary>
''' Rebuilds the tree from the chosen file, adding one node per account row with the row as its Tag,
''' and then selects the first account.
''' </summary>
Public Overrides Sub OnLoadTree(ByVal sFile As Object)
    On Error GoTo ErrHand

    m_DataBaseType = mFormInfo.eDataBaseType

    TVItems.Nodes.Clear()
    Dim d As DataTable = Nothing
    Dim i As Integer
    Dim n As TreeNode
    m_sFile = sFile
    d = Me.OnLoadDataFile(sFile)
    If d Is Nothing Then Exit Sub
    For i = 0 To d.Rows.Count - 1
        ' Column 5 is DispName, so for the example above the node reads "001ledger".
        n = TVItems.Nodes.Add(d.Rows(i)(5))
        n.Tag = d.Rows(i)
    Next
    TVItems.ExpandAll()
    Me.OnSelectFristAcct(TVItems)

    Exit Sub
ErrHand:
    CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
End Sub

''' <summary>
''' Only nodes tagged with a DataRow are handled. The connection uses the account server when
''' bolConWithServer is set; otherwise it uses the IP, instance and port boxes.
''' </summary>
Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

    If e.Tag.GetType Is GetType(DataRow) Then
        vAcct = e.Tag
        mDBName = vAcct(2)
        txtCustName.Text = e.Text
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Years are loaded before periods, and the period query filters on mFormInfo.iBegYear.
        Me.OnLoadYear(0, 0)
        Me.OnLoadPeriod(Nothing)
    End If

End Sub

''' <summary>
''' Walks the tree depth-first. A node is passed to iniTranPar only if it is checked, has no
''' children and carries a DataRow tag; any other node is searched recursively, so a checked parent
''' is never processed itself. Accepts either the TreeView or a TreeNode, through late binding on
''' Nodes.
''' </summary>
Private Function GetNode(ByVal e As Object) As Boolean
    Dim c As TreeNode
    For Each c In e.Nodes
        If c.Checked AndAlso c.Nodes.Count = 0 AndAlso _
            c.Tag.GetType Is GetType(DataRow) Then
            GetNode = True
            iniTranPar(c)
        Else
            GetNode(c)
        End If
    Next
End Function

''' <summary>
''' Points the shared client at one account before the base batch step runs. It sets sCompanyName
''' from the text after the first "|", so "001 | A" gives "A"; without a "|" it uses the whole
''' trimmed text.
''' </summary>
Private Function iniTranPar(ByVal e As TreeNode) As Boolean
    vAcct = e.Tag
    mDBName = vAcct(2)

    If InStr(e.Text, "|") > 0 Then
        sCompanyName = Trim(Split(e.Text, "|")(1))
    Else
        sCompanyName = Trim(e.Text)
    End If ''帐套名称
    If bolConWithServer = True Then
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
    Else
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
    End If
    mFormInfo.MyP8Client.ConnectionString = m_sConn

    MyBase.OnTranBatch() '这个是必须的，没有不行的
End Function

    ''' <summary>
    ''' Returns with no work when the base input check fails. Otherwise it creates the single-bar
    ''' progress shared by every export, sets its step count, runs each checked account, and then
    ''' finishes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not MyBase.OnCheckInput Then Exit Function

        '提取需要抓取的数据
        pAvi = New CommLib.clsProgress((CommLib.clsProgress.iProgressBarType.iOneBar), Me)
        '设置进度条的值
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)

        GetNode(TVItems)
        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Reloads year and period from the globals, so the values that OnLoadPeriod set on screen do
    ''' not carry over into the export.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 3 to 5 that gives 3.
        If mExportClass.xExportDefineFile(m_ClsMenu,
                                          sExportPath, _
                                          mFormInfo.eDataBaseType,
                                          iExportInfo, _
                                          EndPeriod - BegPeriod + 1, _
                                          CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()


        '初始数据采集包
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' An export that returns False (failed or stopped) ends the run before the later files
            ' and OnExportOK.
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


    ''' <summary>
    ''' Writes a monthly calendar of 12 periods for CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function


    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' Passes 1 as the count here, where the later exports pass iMaxProjectCount.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function


    Private Function OnTranProject() As Boolean

        Dim sSql As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True


    End Function



    Private Function OnTranAccount() As Boolean
        Dim sSql As String = "", sSql1 As String = ""

        OnTranAccount = False

        ' Exports code, name, the first character of the code, and a direction of 1 when fx is 0
        ' or -1 for any other value, followed by a constant 0, ordered by code.
        sSql = "select dm,mc,mid(dm,1,1),iif(fx=0,1,-1),0  "
        sSql = sSql & " from kjkmGL  order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True


    End Function

    '科目余额表,期初只取1月份的数据
    Private Function OnTranGLBal() As Boolean

        Dim sSql As String = "", sSql1 As String = ""

        OnTranGLBal = False


        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Each period is exported as its own query; the progress step is added once, after the
            ' last period.
            For i As Integer = BegPeriod To EndPeriod
                sSql = " SELECT kjdm AS KMDM, "
                ' The period number is written as a literal into the QJ column, because yeGL is
                ' filtered by month instead.
                sSql = sSql & i & " AS QJ "
                sSql = sSql & " ,JE AS QCYE "
                sSql = sSql & " ,SL AS QCSL "
                sSql = sSql & " ,jfjeLJ AS JFLJJE "
                sSql = sSql & " ,dfjeLJ AS DFLJJE "
                sSql = sSql & " ,jfslLJ AS JFLJSL "
                sSql = sSql & " ,dfslLJ AS DFLJSL "
                sSql = sSql & " FROM yeGL "
                sSql = sSql & " where year=" & CurYear & " and month = " & i
                sSql = sSql & " order by 1,2"


                ' The sixth argument is False only for the first period; for periods 1 to 3,
                ' period 1 passes False and periods 2 and 3 pass True.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") = False Then Exit Function

                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' The third column is a constant 0.
            sSql = " select kjdm,je "
            sSql = sSql & ",0 from yeGL "
            sSql = sSql & " where year=" & CurYear & " and month =1  order by 1"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If

        Return True

    End Function


    ''' <summary>
    ''' Exports voucher lines for CurYear whose month falls in BegPeriod to EndPeriod, with both
    ''' ends included.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False


        ' Access "&" joins year, month and day with dashes and no zero padding, so month 3 and day
        ' 5 end in "-3-5". The first and fourth columns are empty text.
        sSql = " select '',year&'-'&month&'-'&day,month,'',pzh,fjs,kjdm,zy,jfje,dfje,jfsl,dfsl,zdRen from "
        sSql = sSql & " pzGL where year=" & CurYear & " and month between " & BegPeriod & " and " & EndPeriod
        sSql = sSql & " order by 2,3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

#Region "用选择出的目标项目检查该文件是否需要输出"
   ''' <summary>
   ''' Returns whether the list of selected export file types holds the value passed in, after Val
   ''' converts it.
   ''' </summary>
   Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region

End Class
