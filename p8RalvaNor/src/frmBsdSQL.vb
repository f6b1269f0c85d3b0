Imports System.Data
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports SysProg
Imports p8Form

Partial Public Class frmBsdSQL

    Private mFormInfo As New clsForm
    Private m_vBegDate() As Date

    Private m_sConn As String = ""
    Private mDBName As String = ""

    Private vAcct As DataRow

    Private m_DataBaseType As DBExpand.eDataBaseType 'When initing frm this object from Frame of P8,this value would been to ComboxObject.DataValue

    Private pAvi As clsProgress

    Private m_dbArr As System.Collections.ArrayList() = Nothing
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String

    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As System.Collections.ArrayList
    Private iMaxProjectCount As Integer

    Private i As Integer
    Private s As String
    Private sBegPeriod As String

    Private m_sDriver As String
    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private sID As String = ""

    Public Sub New()
        MyBase.New()

        'For the Windows Form Designer
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '节点名称 eCollectType
        'IntArrDataBaseType 数据库类型集合
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo L1
        Dim hT As New Hashtable
        Dim arr As New ArrayList
        Dim sPath As String
        Dim sValue As String
        Dim sName As String
        Dim sKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer"
        Dim sCompKey As String
        Dim aryKey() As String
        Dim aryKey1() As String
        Dim aryKey2() As String
        Dim i, j, k As Integer
        Dim sRegKey As String
        sPath = ""
        sValue = ""
        aryKey = {}
        aryKey1 = {}
        aryKey2 = {}
        ' Every user key under Installer\UserData is walked, and every product under each of them.
        aryKey = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sKey & "\UserData", "")
        For i = 0 To aryKey.Length - 1
            sRegKey = sKey & "\UserData\" & aryKey(i)
            aryKey1 = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, CommLib.clsComm.OnlyText(sRegKey) & "\Products", "")
            For j = 0 To aryKey1.Length - 1
                sName = CommLib.clsComm.OnlyText(sRegKey) & "\Products\" & aryKey1(j)
                sValue = CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, CommLib.clsComm.OnlyText(sName) & "\InstallProperties", "DisplayName")
                If sValue Like "*百顺达*" Then
                    aryKey2 = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, CommLib.clsComm.OnlyText(sRegKey) & "\Components", "")
                    For k = 0 To aryKey2.Length - 1
                        sCompKey = CommLib.clsComm.OnlyText(sRegKey) & "\Components\" & aryKey2(k)
                        ' The value name read under each component is the product key found above,
                        ' so this is the path that product registered for that component. Its
                        ' parent folder becomes the sPara that OnAutoSearch later receives as
                        ' StartPara.
                        sPath = CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sCompKey, aryKey1(j))
                        If sPath Like "*csd.exe*" Then
                            sPath = CommLib.clsFile.GetParentPath(sPath)
                            Exit For
                        End If
                    Next
                    If System.IO.Directory.Exists(sPath) Then
                        hT = New Hashtable
                        hT.Add("sName", sValue)
                        hT.Add("sPara", sPath)
                        arr.Add(hT)
                        ' Only the first installed product whose display name matches is returned,
                        ' so the list holds at most one entry.
                        Return arr
                    End If
                End If
            Next
        Next
        Return arr
L1:
        Return arr
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim sIniFile As String
        Dim sServer As String = ""
        Dim sUid As String = ""
        Dim sPwd As String = ""
        Dim sINiPath As String
        Dim bOK As Boolean = False

        sINiPath = StartPara
        bOK = False
        If sINiPath <> "" Then
            sIniFile = sINiPath & "\" & "csd.ini"
            If System.IO.File.Exists(sIniFile) Then
                sServer = UCase(DBExpand.xReadProFile(sIniFile, "csd", "servername"))
                sUid = DBExpand.xReadProFile(sIniFile, "csd", "logid")
                sPwd = DBExpand.xReadProFile(sIniFile, "csd", "logpass")
                ' The server name is upper-cased, and a blank one falls back to this machine's
                ' host name.
                If sServer = "" Then sServer = System.Net.Dns.GetHostName
                mFormInfo.AcctServer = sServer
                mFormInfo.AcctUid = sUid
                mFormInfo.AcctPwd = sPwd
                ' True is returned only when csd.ini exists in the given folder; any error returns
                ' False.
                Return True
            Else
                sINiPath = ""
            End If
        End If
L0:
        Return bOK
    End Function


    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sConn As String = ""
        Dim sSQL As String
        Dim dtTemp As DataTable = Nothing
        Dim dtCopy As DataTable = Nothing
        Dim dt As DataTable = Nothing
        sConn = "" : dt = Nothing
        sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "csd", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        sSQL = "select zth"
        sSQL &= ",zth + '|' + dwmc"
        sSQL &= ",dwmc,hbmc"
        sSQL &= " from chsdw order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtTemp = mFormInfo.MyP8Client.GetDataTable
        dtCopy = New DataTable
        dtCopy.TableName = "AcctData"
        dtCopy.Columns.Add("ZtBh")
        dtCopy.Columns.Add("ZtName")
        dtCopy.Columns.Add("ServerName")
        dtCopy.Columns.Add("DBType")
        dtCopy.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtCopy.Columns.Add("UID")
        dtCopy.Columns.Add("PWD")
        dtCopy.Columns.Add("DispName")
        dtCopy.Columns.Add("Hbmc")

        If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            MsgBox("百顺达财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Return dt
        End If
        Dim i As Integer
        Dim dr As DataRow
        For i = 0 To dtTemp.Rows.Count - 1
            '虽然帐套编号唯一,但实际取数却采用了帐套名称
            If CommLib.clsComm.xFormat(dtTemp.Rows(i).Item(0)) <> "" Then
                dr = dtCopy.NewRow
                dr("ZtBh") = CommLib.clsComm.xFormat(dtTemp.Rows(i).Item(0))
                dr("ZtName") = CommLib.clsComm.xFormat(dtTemp.Rows(i).Item(2))
                dr("ServerName") = cobServer.Text
                dr("DBType") = m_DataBaseType
                dr("UID") = txtUID.Text
                dr("PWD") = txtPWD.Text
                dr("DispName") = CommLib.clsComm.xFormat(dtTemp.Rows(i).Item(1))
                dr("Hbmc") = CommLib.clsComm.xFormat(dtTemp.Rows(i).Item(3))
                dtCopy.Rows.Add(dr)
            End If
        Next
        Return dtCopy
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dt
    End Function

    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim sConn As String = ""
        Dim sSQL As String
        Dim dtTemp As DataTable = Nothing
        Dim dtCopy As DataTable = Nothing
        Dim dt As DataTable = Nothing
        Dim dt1 As DataTable = Nothing
        sConn = "" : dt = Nothing : dt1 = Nothing
        sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        sSQL = " Select name "
        sSQL &= " from sysdatabases "
        ' System and sample databases are left out before the remaining ones are probed.
        sSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt1 = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            MsgBox("无百顺达帐套!", MsgBoxStyle.Information)
            Return dtCopy
        End If
        For i As Integer = 0 To dt1.Rows.Count - 1
            If sSQL <> "" Then sSQL &= vbNewLine & " union all "
            ' Each remaining database is probed for a user table CHSDW. Quotes in the name are
            ' doubled for the literal, and ] is doubled inside the brackets.
            sSQL &= " select '" & Replace(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0)), "'", "''") & "' n1"
            sSQL &= " from [" & Replace(CommLib.clsComm.xFormat(dt1.Rows(i).Item(0)), "]", "]]") & "].dbo.sysobjects "
            sSQL &= " where upper(name) ='CHSDW' and type ='U'"
        Next
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        sSQL = ""
        If Not IsNothing(dt) AndAlso dt.Rows.Count <> 0 Then
            For j As Integer = 0 To dt.Rows.Count - 1
                If sSQL <> "" Then sSQL &= vbNewLine & "union all" & vbNewLine
                sSQL &= "select zth"
                sSQL &= ",zth + '|' + dwmc"
                sSQL &= ",dwmc"
                sSQL &= ",hbmc"
                ' There is one chsdw query per database holding the table. The order by 1 added
                ' below sorts the whole union by set number.
                sSQL &= " from [" & Replace(CommLib.clsComm.xFormat(dt.Rows(j).Item(0)), "]", "]]") & "].dbo.chsdw"
            Next
        Else
            MsgBox("无百顺达帐套!", MsgBoxStyle.Information)
            Return dtCopy
        End If
        If sSQL = "" Then
            MsgBox("无百顺达帐套！", MsgBoxStyle.Information)
            Return dtCopy
        End If
        If sSQL <> "" Then
            sSQL &= " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtTemp = mFormInfo.MyP8Client.GetDataTable
        dtCopy = New DataTable
        dtCopy.TableName = "AcctData"
        dtCopy.Columns.Add("ZtBh")
        dtCopy.Columns.Add("ZtName")
        dtCopy.Columns.Add("ServerName")
        dtCopy.Columns.Add("DBType")
        dtCopy.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtCopy.Columns.Add("UID")
        dtCopy.Columns.Add("PWD")
        dtCopy.Columns.Add("DispName")
        dtCopy.Columns.Add("Hbmc")

        If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            MsgBox("无百顺达帐套!", MsgBoxStyle.Information)
            ' An empty union returns Nothing rather than an empty table, as do the earlier exits,
            ' where dtCopy is still Nothing.
            Return Nothing
        End If
        Dim k As Integer
        Dim dr As DataRow
        For k = 0 To dtTemp.Rows.Count - 1
            '虽然帐套编号唯一,但实际取数却采用了帐套名称
            If CommLib.clsComm.xFormat(dtTemp.Rows(k).Item(0)) <> "" Then
                dr = dtCopy.NewRow
                dr("ZtBh") = CommLib.clsComm.xFormat(dtTemp.Rows(k).Item(0))
                dr("ZtName") = CommLib.clsComm.xFormat(dtTemp.Rows(k).Item(2))
                dr("ServerName") = cobServer.Text
                dr("DBType") = m_DataBaseType
                dr("UID") = txtUID.Text
                dr("PWD") = txtPWD.Text
                dr("DispName") = CommLib.clsComm.xFormat(dtTemp.Rows(k).Item(1))
                dr("Hbmc") = CommLib.clsComm.xFormat(dtTemp.Rows(k).Item(3))
                dtCopy.Rows.Add(dr)
            End If
        Next
        Return dtCopy
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return Nothing
    End Function

    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim sConn As String = ""
        Dim Table As DataTable
        Dim MaxYear As Integer
        Dim MinYear As Integer
        Dim bResult As Boolean
        sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "csd", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        sql = "Select distinct [year] "
        sql &= " from cmk where zth = '" & Replace(sID, "'", "''") & "'"
        sql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sql
        Table = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Table) OrElse Table.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' Because of order by 1, the first row is the earliest year and the last row the
            ' latest. With no rows both stay 0, and the base receives 0 and 0.
            MinYear = Table.Rows(0).Item(0)
            MaxYear = Table.Rows(Table.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(MinYear, MaxYear)
        Return bResult
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return bResult
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim MaxPeriod As Long : Dim MinPeriod As Long
        Dim dt As DataTable : Dim sSQL As String
        Dim vPeriod As New System.Collections.ArrayList
        Dim bResult As Boolean
        Dim sDBName As String
        sSQL = "" : MaxPeriod = 0 : MinPeriod = 0
        CurYear = mFormInfo.iBegYear
        ' The year database name is "zt", then the set number, then the year, with no separator,
        ' so set 001 in year Y opens zt001Y. m_sConn, built here, is also the connection every
        ' later export uses.
        sDBName = "zt" & sID & CurYear
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
            sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        sSQL = "Select qsy,maxyf"
        sSQL &= " from crc order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("百顺达财务软件帐套信息丢失!", MsgBoxStyle.Critical)
        Else
            MinPeriod = CommLib.clsComm.xFormat(dt.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
            MaxPeriod = CommLib.clsComm.xFormat(dt.Rows(0).Item(1), clsComm.iDataFormat.iInteger)
        End If
        ' Only the first row of crc is read, so qsy 1 and maxyf 12 give periods 1 to 12. With no
        ' rows both stay 0, and the list holds the single period 0.
        For i = MinPeriod To MaxPeriod
            vPeriod.Add(i)
        Next

        '定义会计期间的钩子
        MyBase.OnLoadPeriod(vPeriod)
        Return bResult
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Dim ai As Integer
        Dim TempNode As TreeNode
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Call MyBase.OnLoadTree(Nothing)
        Dim dt As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        If IsNothing(dt) Then Exit Sub
        For ai = 0 To dt.Rows.Count - 1
            ' Column 6 is DispName, the "zth|dwmc" text. iniTranPar recovers the company name from
            ' this text, so the column order built in OnLoadAcct and OnLoadAcctMore must stay as
            ' it is.
            TempNode = TVItems.Nodes.Add(dt.Rows(ai)(6))
            TempNode.Tag = dt.Rows(ai)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            txtCustName.Text = vAcct(1)
            ' sID must be set before OnLoadYear and OnLoadPeriod, because both build their queries
            ' from it.
            sID = vAcct(0)
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    Private Function GetNode(ByVal e As Object) As Boolean
        Dim cnode As TreeNode
        For Each cnode In e.Nodes
            ' Only checked leaf nodes tagged with a DataRow are exported; every other node is
            ' searched recursively. Each match runs its own OnTranBatch through iniTranPar.
            If cnode.Checked AndAlso cnode.Nodes.Count = 0 AndAlso cnode.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(cnode)
            Else
                GetNode(cnode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        If InStr(e.Text, "|") > 0 Then
            ' This takes the text between the first and second "|", so "01|Alpha" gives "Alpha". A
            ' name that itself holds "|" is cut at that character.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = (Trim(e.Text))
        End If
        ' The set's year database is built as OnLoadPeriod builds it.
        sID = vAcct(0)
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "zt" & sID & mFormInfo.iBegYear, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        '连接与数据库操作.
        mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        If MyBase.OnCheckInput() Then
            pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
            mFormInfo.TranPgr = pAvi
            Dim vStep As New clsProStep(Me)
            pAvi.xSetProgressStep(vStep.OnGetSetp)
            ' Progress must be set up before the nodes are walked, because each export step
            ' advances pAvi. OnTranBatchOK runs once, after all checked sets.
            GetNode(TVItems)
            OnTranBatchOK()
        End If
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Reports whether this file type is among those chosen for export.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        m_dbArr = Nothing
        CurYear = Me.iCurYear : BegPeriod = Me.iBegPeriod : EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath : iExportInfo = Me.mArrExportInfo
        iMaxProjectCount = 1

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file must succeed first; if it fails, nothing else is exported and False is
        ' returned. The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()
        ' The file steps run in this order, and a step that returns False stops the later ones.
        If Me.iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Twelve periods are always exported for CurYear, whatever maxyf the set holds.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        ' iMaxProjectCount is also set to 1 in OnMyTranProc, so the account, balance and voucher
        ' exports receive 1 when the project type file is not chosen.
        iMaxProjectCount = 1
        OnTranProjectType = False
        ' DISTINCT over constants yields one row when cwldw has rows and none when it is empty.
        sSQL = "SELECT distinct 'C'"
        sSQL &= ",'往来单位'"
        sSQL &= " FROM cwldw"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        ' Project codes are dqbm + '-' + dwbm under type 'C', the same form used in the
        ' counterparty column of balances and vouchers, so the files match on that code.
        sSQL = "SELECT  distinct 'C', dqbm + '-' + dwbm"
        sSQL &= ",dwmc"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM cwldw order by 2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT kmbm"
        sSQL &= ",kmmc"
        sSQL &= ",left(kmbm,1)"
        sSQL &= ",yefx"
        ' Accounts with kmtz 4 get flag 1 and all others get 0. left(kmbm,1) takes the first
        ' character of the account code.
        sSQL &= ",case kmtz when 4 then 1 else 0 end"
        sSQL &= " FROM ckm "
        sSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Each period is exported by its own query. The append flag is False only for
            ' BegPeriod, so the first pass starts the file and later passes add to it.
            For i = BegPeriod To EndPeriod
                sSQL = ""
                sSQL = "SELECT b.kmbm "
                sSQL &= ", " & i
                ' Multiplying by both the balance row's direction and the account's direction
                ' keeps the sign when they agree and negates it when they differ. For example,
                ' qcye 100 with b.yefx -1 and p.yefx 1 gives -100.
                sSQL &= ", b.qcye * b.yefx * p.yefx "
                sSQL &= ", b.qcsl * b.yefx * p.yefx "
                sSQL &= ", b.jffse "
                sSQL &= ", b.dffse "
                sSQL &= ", b.sljffse"
                sSQL &= ", b.sldffse"
                sSQL &= " FROM czw b Inner Join ckm p"
                sSQL &= " On b.kmbm=p.kmbm"
                sSQL &= " where b.kjqj = " & i
                sSQL &= " order by 1"
                '可能存在系统帐，所以先删后填,只有删除一次。因为存在分段取数，所以需要判断是否分段取数.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod)) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Without the per-period option, only opening balances of BegPeriod are exported.
            ' Account rows come from czw with a blank counterparty code, then counterparty rows
            ' from cfzhs with quantity 0. The final order by 1 sorts the whole union by account
            ' code.
            sSQL = "SELECT b.kmbm "
            sSQL &= ",'' as fCustCode" '客商代码
            sSQL &= ",qcye * b.yefx * p.yefx"
            sSQL &= ",qcsl * b.yefx * p.yefx"
            sSQL &= " FROM czw b Inner Join ckm p"
            sSQL &= " On b.kmbm=p.kmbm"
            sSQL &= " where b.kjqj = " & BegPeriod
            sSQL &= vbNewLine & " Union All " & vbNewLine
            sSQL &= "SELECT b.kmbm "
            sSQL &= ",b.dqbm + '-' + b.dwbm"
            sSQL &= ",qcye * b.yefx * p.yefx"
            sSQL &= ",0"
            sSQL &= " FROM cfzhs b Inner Join ckm p"
            sSQL &= " On b.kmbm=p.kmbm"
            sSQL &= " where b.yf = " & BegPeriod
            sSQL &= " and b.dwbm <> ''"
            sSQL &= " order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        Return True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = ""
        sSQL = "SELECT NULL"
        sSQL &= ",'" & CurYear & "-' + yf + '-' + rq"
        sSQL &= ",kjqj"
        sSQL &= ",pzlx"
        sSQL &= ",pzbh"
        sSQL &= ",pjzs"
        sSQL &= ",kmbm"
        sSQL &= ",dqbm+'-'+dwbm"
        sSQL &= ",zy"
        ' Only yefx 1 counts as debit and only -1 as credit. Any other value puts 0 on both sides.
        sSQL &= ",case when yefx = 1 then je else 0 end"
        sSQL &= ",case when yefx = -1 then je else 0 end"
        sSQL &= ",case when yefx = 1 then sl else 0 end"
        sSQL &= ",case when yefx = -1 then sl else 0 end"
        'zdy--填制
        sSQL &= ",zdy"
        sSQL &= ",1" '序时账标识
        sSQL &= ",xh"
        sSQL &= " FROM cpz "
        ' Periods are padded to two digits, so 3 to 11 becomes '03' and '11'.
        sSQL &= " where kjqj between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Rows sort by kjqj, pzlx, pzbh and then xh, which is the 16th column.
        sSQL &= " order by 3,4,5,16"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

End Class
