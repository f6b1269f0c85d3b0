' Exports accounting data from a file-based source into an export set. OnLoadTree lists account
' sets in one of two ways: from the Ztdbf.ovl table for account-file style, or as a single chosen
' directory for data-file style. Each set becomes a tree node tagged with its DataRow. Selecting a
' node builds m_sConn from that row's DBName and reloads the year and period lists. OnTranProc
' creates the shared progress object pAvi, then GetNode calls iniTranPar for each checked leaf,
' which points MyP8Client at that account and starts a base batch. OnMyTranProc writes a define
' file and then the selected parts in a fixed order: period, project type, project, account,
' balance, voucher.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.oledb
Imports System.IO

Imports p8Form
Imports CommLib
Imports SysProg

Public Class AccountExportForm3
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' The source settings handed to the base form in OnP8Start. Its MyP8Client is the one database
    ''' client every query here runs on, and OnLoadAcctFile, OnLoadYear and iniTranPar each
    ''' overwrite its connection string before use.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The DataRow tag of the node last selected or last processed. Its column 2 (DBName) is copied
    ''' into mDBName.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Stays Nothing until OnTranProc creates it. OnMyTranProc and every OnTran step call it
    ''' without a check, so OnTranProc must run first.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Copied from the globals in New and again at the start of OnMyTranProc. They bound the
    ''' voucher query and the balance loop, and EndPeriod - BegPeriod + 1 is the period count given
    ''' to the define file.
    ''' </summary>
    Dim CurYear, BegPeriod, EndPeriod As Integer
    ''' <summary>
    ''' Starts as DB2 and is replaced by mFormInfo.eDataBaseType in OnLoadTree. It is written into
    ''' the DBType column of every listed row.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType ' DB2
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Its only assignment here sets it to 0, in OnTranProjectType. It is passed as the count
    ''' argument of the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim iItemCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    ''' <summary>
    ''' Built by OnLoadTreeItem and iniTranPar from mDBName and the login boxes. OnLoadYear queries
    ''' through it, so a node must be selected before years can load.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate, EndDate As String
    ''' <summary>
    ''' Column 2 of the selected row. In account-file style this is ztml from Ztdbf.ovl; in
    ''' data-file style it is the full directory path.
    ''' </summary>
    Dim mDBName As String = ""
#Region "基本事件"
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        m_DataBaseType = DBExpand.eDataBaseType.eDB_DB2
        iExportInfo = mArrExportInfo

        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base is first called with Nothing, then mFormInfo is filled and passed in a second call.
    ''' The settings describe local-file collection, the Fin export only, the DB2 type, a fixed
    ''' account file Ztdbf.ovl, and *.ovl data files chosen by path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_DB2}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Ztdbf.ovl"
        mFormInfo.AcctFileCaption = "帐套文件(Ztdbf.ovl)"
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.ovl"
        mFormInfo.DataFileCaption = "数据文件(*.ovl)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Succeeds only when StartPara names an existing directory. That path then becomes mAcctFile
    ''' and the server box text. An empty string, a missing directory or any error returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorProc
        OnAutoSearch = False

        Dim vpath As String = StartPara
        If StartPara = "" Then Exit Function
        If Directory.Exists(vpath) Then
            mFormInfo.mAcctFile = vpath
            MyBase.cobServer.Text = vpath
            OnAutoSearch = True
        End If

ErrorProc:
    End Function

    ''' <summary>
    ''' Connects to the parent directory of mAcctFile and reads zt, ztm and ztml from Ztdbf.ovl,
    ''' sorted by zt. Each row with a non-blank zt becomes an AcctData row. For example, zt 001 and
    ''' ztm Sales give ZtBh 001, ZtName Sales and DispName 001|Sales.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrorProc

        Dim vData As New DataTable
        ' On an empty result or an error the caller gets this empty, column-less vData rather than
        ' vTran. OnLoadTree then adds no nodes.
        OnLoadAcctFile = vData

        Dim vConn As String
        vConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                            clsFile.GetParentPath(Trim(mFormInfo.mAcctFile)), _
                            "", "", "", _
                            MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Dim vSql As String
        vSql = "select zt "
        vSql = vSql & ",ztm "
        vSql = vSql & ",ztml "
        vSql = vSql & " from Ztdbf.ovl"
        vSql = vSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = vConn
        mFormInfo.MyP8Client.CommandText = vSql
        vData = mFormInfo.MyP8Client.GetDataTable

        Dim vTran As DataTable
        vTran = New DataTable
        vTran.TableName = "AcctData"
        vTran.Columns.Add("ZtBh")
        vTran.Columns.Add("ZtName")
        vTran.Columns.Add("DBName")
        vTran.Columns.Add("ServerName")
        vTran.Columns.Add("DBType")
        vTran.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vTran.Columns.Add("UID")
        vTran.Columns.Add("PWD")
        vTran.Columns.Add("DispName")
        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            MsgBox("无鑫汇普财务软件帐套信息!", vbInformation, "")
            Exit Function
        End If

        Dim i As Integer
        Dim vRow As DataRow
        For i = 0 To vData.Rows.Count - 1
            ' Rows whose zt formats to an empty string are skipped, so a blank account code never
            ' reaches the tree.
            If clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vRow = vTran.NewRow
                'select zt ",ztm ",ztml 
                vRow("ZtBh") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("ZtName") = clsComm.xFormat(vData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("DBName") = clsComm.xFormat(vData.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("ServerName") = MyBase.cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("UID") = MyBase.txtUID.Text
                vRow("PWD") = MyBase.txtPWD.Text
                ' Column 7 becomes the node text in OnLoadTree. iniTranPar later takes the text
                ' after the first "|" as the company name, so 001|Sales yields Sales.
                vRow("DispName") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(vData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)

                vTran.Rows.Add(vRow)
            End If
        Next

        Return vTran
ErrorProc:

        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Treats sFile as a directory path. An existing directory yields exactly one row; otherwise
    ''' the table has its columns but no rows. If clsComm.xGetFileNameWOExt returns zt001 for the
    ''' path, ZtBh is 001 (its last three characters), ZtName is the name returned for the parent
    ''' folder, and DBName is the full path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing

        Dim vData As DataTable = Nothing
        Dim vTran As New DataTable
        vTran.TableName = "AcctData"
        vTran.Columns.Add("ZtBh")
        vTran.Columns.Add("ZtName")
        vTran.Columns.Add("DBName")
        vTran.Columns.Add("ServerName")
        vTran.Columns.Add("DBType")
        vTran.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vTran.Columns.Add("UID")
        vTran.Columns.Add("PWD")
        vTran.Columns.Add("DispName")

        Dim vRow As DataRow
        If Directory.Exists(sFile) = True Then
            vRow = vTran.NewRow

            vRow("ZtBh") = Strings.Right(clsComm.xGetFileNameWOExt(sFile), 3)
            vRow("ZtName") = clsComm.xGetFileNameWOExt(clsFile.GetParentPath(sFile))
            vRow("DBName") = sFile
            vRow("ServerName") = MyBase.cobServer.Text
            vRow("DBType") = m_DataBaseType
            vRow("UID") = MyBase.txtUID.Text
            vRow("PWD") = MyBase.txtPWD.Text
            vRow("DispName") = Strings.Right(clsComm.xGetFileNameWOExt(sFile), 3) & "|" & clsComm.xGetFileNameWOExt(clsFile.GetParentPath(sFile))
            vTran.Rows.Add(vRow)
        End If

        vData = vTran
        OnLoadDataFile = vData
    End Function
    ''' <summary>
    ''' The list is cleared by the (0,0) call made before On Error, so an exception there is not
    ''' caught by ErrHand. It then reads the distinct years of the date column in pzbase.cwf through
    ''' m_sConn. Because the query orders by column 1, row 0 holds the earliest year and the last
    ''' row the latest, and both are passed to the base.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iEndY, iBegY As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHand
        Dim sSql As String
        sSql = "select distinct year(date) from pzbase.cwf order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", vbCritical, "")
            Exit Function
        End If

        iBegY = vData.Rows(0).Item(0)
        iEndY = vData.Rows(vData.Rows.Count - 1).Item(0)
        Call MyBase.OnLoadYear(iBegY, iEndY)
        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' After clearing the list with Nothing, it always offers periods 1 to 12, whatever arrPeriod
    ''' or the year holds. This matches the voucher query, which treats period n as calendar month
    ''' n.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrorProc

        MyBase.OnLoadPeriod(Nothing)

        Dim year As Integer = mFormInfo.iBegYear

        Dim BegP, EndP As Long
        BegP = 1
        EndP = 12
        Dim i As Integer
        Dim arrTime As New ArrayList
        For i = BegP To EndP
            arrTime.Add(i)
        Next

        MyBase.OnLoadPeriod(arrTime)
        Exit Function
ErrorProc:

        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Walks the tree depth-first. A node is processed when it is checked, has no children and is
    ''' tagged with a DataRow; every other node is descended into. Each match runs iniTranPar, and
    ''' with it a whole batch, at once, so accounts export in tree order, one batch per checked
    ''' leaf.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim vNode As TreeNode
        Dim IsChck As Boolean
        For Each vNode In e.Nodes
            IsChck = vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow)
            If IsChck Then
                GetNode = True
                iniTranPar(vNode)
            Else
                Call GetNode(vNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets vAcct, mDBName, sCompanyName and m_sConn the same way OnLoadTreeItem does, then points
    ''' MyP8Client at m_sConn before the base batch starts. Split(...)(1) keeps only the second
    ''' piece, so a|b|c gives b.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        Dim IsThere As Boolean = InStr(e.Text, "|") > 0
        If IsThere = True Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' bolConWithServer chooses between the server-name box and the separate IP, instance and
        ' port boxes as the connection target.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                mDBName, _
                                MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, _
                                MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()

    End Function

    ''' <summary>
    ''' Returns early if OnCheckInput fails. The progress object is created before the tree walk
    ''' because every export step uses pAvi. OnTranBatchOK is called once, after all checked
    ''' accounts.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New clsProStep(Me)
        ' The step count is taken from vProStep.OnGetSetp, with a starting value of 0.
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' The source is chosen by eCollectStyle, and in data-file style vData is used as the directory
    ''' path. Each row becomes a top-level node with no children, so GetNode treats every checked
    ''' node as an account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrorProc
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vTable As DataTable = Nothing

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then
            vTable = OnLoadAcctFile(mFormInfo.AcctFile)
        Else
            vTable = OnLoadDataFile(vData)
        End If
        Dim i As Integer
        Dim vNode As TreeNode
        For i = 0 To vTable.Rows.Count - 1
            ' Index 7 is DispName, the eighth column added by both loaders.
            vNode = TVItems.Nodes.Add(vTable.Rows(i).Item(7))
            vNode.Tag = vTable.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrorProc:

        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It rebuilds m_sConn and reloads years and then
    ''' periods. OnLoadYear sets MyP8Client's connection from m_sConn, so it must follow the
    ''' connection build.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)

            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                    mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                    mDBName, _
                                    MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, _
                                    MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            End If

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Year, periods and export list are re-read for every batch, because New captured them
    ''' only once. A failed define file or step ends the run before OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim blnIsOK As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        '========================================================================================
        blnIsOK = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count from the current range; for example, periods 3 to
        ' 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
        EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()

        ' Unless the Fin export is selected, only the define file and OnExportOK run. Within the
        ' Fin branch each part runs only if CheckExportFile finds its type in the selected list.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        Call mExportClass.OnExportOK()
        blnIsOK = True
        Return blnIsOK
    End Function
    ''' <summary>
    ''' Exports 12 monthly periods for CurYear, with no SQL. A stop request on pAvi returns False
    ''' even after a successful export, which ends OnMyTranProc.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        Dim vSql As String
        vSql = ""

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, _
                                    CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Exports project types with an empty query and a count of 1. It also resets iMaxProjectCount
    ''' to 0 before the later exports use it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim vSql As String
        vSql = ""
        iMaxProjectCount = 0

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType _
            , mFormInfo.MyP8Client, _
                vSql, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim vSql As String
        vSql = ""


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, _
                vSql, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True

    End Function
    ''' <summary>
    ''' Returns code, name, the first character of the code, a direction, and 0. For example, km
    ''' 1001 gives 1 in the third column. The direction is ' 1' when jdfx is true and '-1'
    ''' otherwise, so both values are two characters long.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim vSql As String
        vSql = ""
        vSql = "SELECT km"
        vSql = vSql & ",kmm"
        vSql = vSql & ",left(km,1)"
        vSql = vSql & ",iif(jdfx,' 1','-1')"
        vSql = vSql & ",0"
        vSql = vSql & " FROM kmdbf.cwf "
        vSql = vSql & " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, _
                vSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True

    End Function
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim vSql As String
        vSql = ""

        ' In this branch one balance export runs per period from BegPeriod to EndPeriod. The
        ' fifth argument is False only for the first period, and one progress step is added
        ' after the last period.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, vSql, pAvi, (i > BegPeriod), 1, "") = False Then Exit Function
                If pAvi.xStoped Then
                    Exit Function
                End If
            Next
            pAvi.xAddStep()
        Else
            ' When OnIsZZGLBal is false, one export writes each account's ncs and ncsl from
            ' kmdbf.cwf. Accounts with an empty km are left out.
            vSql = "SELECT km"
            vSql = vSql & ",ncs"
            vSql = vSql & ",ncsl"
            vSql = vSql & " FROM kmdbf.cwf "
            vSql = vSql & " where km<>''"
            vSql = vSql & " Order By 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, vSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If
        OnTranGLBal = True

    End Function
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim vSql As String
        vSql = ""
        vSql = "SELECT '' "
        vSql = vSql & ",date"
        vSql = vSql & ",MONTH(date)"
        vSql = vSql & ",''"
        vSql = vSql & ",pzh"
        vSql = vSql & ",0"
        vSql = vSql & ",jkm as kmdm"
        vSql = vSql & ",zym"
        vSql = vSql & ",jje as jfje"
        vSql = vSql & ",0 as dfje"
        vSql = vSql & ",0"
        vSql = vSql & ",0"
        vSql = vSql & ",lr"
        vSql = vSql & ",pz_no"

        vSql = vSql & " FROM  Pzbase.cwf "
        vSql = vSql & " where jje<>0"
        ' CurYear and the period bounds are concatenated into the SQL as numbers. Period n is
        ' matched to calendar month n of the date column.
        vSql = vSql & " and year(date)=" & CurYear & " and month(date)>=" & BegPeriod & " and month(date)<=" & EndPeriod

        vSql = vSql & vbCrLf & " union all " & vbCrLf

        vSql = vSql & " SELECT '' "
        vSql = vSql & ",date"
        vSql = vSql & ",MONTH(date)"
        vSql = vSql & ",''"
        vSql = vSql & ",pzh"
        vSql = vSql & ",0"
        vSql = vSql & ",dkm as kmdm"
        vSql = vSql & ",zym"
        vSql = vSql & ",0 as jfje"
        vSql = vSql & ",dje as dfje"
        vSql = vSql & ",0"
        vSql = vSql & ",0"
        vSql = vSql & ",lr"
        vSql = vSql & ",pz_no"

        vSql = vSql & " FROM  Pzbase.cwf "
        vSql = vSql & " where dje<>0"
        vSql = vSql & " and year(date)=" & CurYear & " and month(date)>=" & BegPeriod & " and month(date)<=" & EndPeriod


        ' Column positions 2, 5 and 14 are date, pzh and pz_no. The order applies to the whole
        ' union, so a voucher's debit and credit lines sort together.
        vSql = vSql & vbCrLf & " order by 2,5,14"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, _
                    vSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Looks up Val(i), the numeric form of the file type, in
    ''' mclsExportFileType.mArrExportFileType. OnMyTranProc uses the result to skip parts that were
    ''' not selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region
End Class
