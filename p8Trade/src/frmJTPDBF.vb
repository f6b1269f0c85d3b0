' Reads an account-set list and yearly DBF tables from a legacy ledger folder and exports periods,
' item types, items, accounts, balances and vouchers through the shared export class. OnP8Start
' sets up the base form, which can take either the TZXX account file or a folder of DBF files.
' OnLoadTree builds the set list, and OnLoadTreeItem finds a set's data folder and loads its years
' and months. OnTranProc then hands each checked set to the base batch routine. mDataPath,
' mDataLock, CurYear and iMaxProjectCount are set by the earlier steps and read by the later
' queries. When mDataLock is set, OnInitData decodes undated copies for the queries to read, and
' OnAfterExport deletes them.
Imports CommLib
Imports p8Form
Imports CommLib.clsComm

Public Class frmJTPDBF
    Inherits frmP8Form

    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client is shared, and several methods point its
    ''' ConnectionString at a different folder.
    ''' </summary>
    Dim mFormInfo As New clsForm

    Dim vAcct As DataRow '帐套信息
    ''' <summary>
    ''' Set to the chosen file by OnLoadTree and to the node's path column by OnLoadTreeItem and
    ''' OnTranProc; OnTranTableProc passes it as the only table entry.
    ''' </summary>
    Dim m_sFile As String
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These three start from the globals when the form is built and are refreshed in OnMyTranProc;
    ''' OnLoadPeriod also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Captured in OnLoadTree and used for the tree connection strings and OnGetInfo's own client.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Last connection string built; OnGetInfo reads it, so it must be set before that call.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Column count passed to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Folder holding the year tables; a relative path column is joined onto column 0 of the set
    ''' row.
    ''' </summary>
    Private mDataPath As String
    ''' <summary>
    ''' True when an extensionless JZMC&lt;year&gt; file exists; queries then read the undated names
    ''' that OnInitData decodes.
    ''' </summary>
    Private mDataLock As Boolean

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is called once with Nothing before the settings are filled, and again with them
        ' at the end.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile

        ' Only the financial export and the FoxPro DBF database type are offered.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_FoxProv}


        ' Account mode picks the TZXX file by name; data mode picks a folder of DBF files.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "TZXX"
        mFormInfo.AcctFileCaption = "金拓普帐套文件(TZXX)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "(*.DBF)"
        mFormInfo.DataFileCaption = "金拓普数据文件 (*.DBF)"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Walks the HKLM uninstall keys and stops at the first whose name matches the pattern, so the
    ''' list holds one Hashtable (sName, sPara) or none.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vHash As New Hashtable
        Dim map As New ArrayList
        Dim sPath As String = ""

        Dim sValues As String() = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")
        For i As Integer = 0 To sValues.Length - 1
            If sValues(i).ToString.Trim Like "*拓普财务软件_帐务系统*" Then
                Dim sTmp As String = sValues(i).ToString.Trim
                sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                              "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sTmp, _
                              "UninstallString", "")
                sPath = xGetParentDirectory(xGetPathName(sPath))
                If sTmp <> "" Then
                    vHash = New Hashtable
                    vHash.Add("sName", sTmp)
                    vHash.Add("sPara", sPath)
                    map.Add(vHash)

                    Exit For
                End If
            End If
        Next

        Return map
    End Function

    ''' <summary>
    ''' When StartPara holds a TZXX file, that file becomes the account file and is shown in
    ''' cobServer; otherwise the result is False, including after an error.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo Err

        Dim bRet As Boolean = False
        If StartPara <> "" Then
            Dim sTmpFile As String = StartPara & "\TZXX"
            If System.IO.File.Exists(sTmpFile) Then
                mFormInfo.mAcctFile = sTmpFile
                cobServer.Text = mFormInfo.mAcctFile
                Return True
            End If
        End If

        Return bRet
Err:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim tmp4 As New System.Collections.ArrayList
        ' The incoming dbname list is ignored and replaced by the single current file.
        tmp4.Add(m_sFile) '只执行第V表,默认-1 全执行
        MyBase.OnTranTableProc(tmp4, v)

    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' If the input check fails, the function leaves before any progress bar or connection is
        ' created.
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If

        ' One double progress bar serves every checked set, so its steps build up across the loop.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)

        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes.Item(i).Checked Then
                ' Column 2 of the set row is the path column, the same one OnLoadTreeItem reads.
                m_sFile = TVItems.Nodes.Item(i).Tag.item(2)
                vAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)
                ' The data path is resolved for each checked set, as OnLoadTreeItem does.
                mDataPath = clsComm.xFormat(Trim(vAcct(2)), clsComm.iDataFormat.iString)
                If Not mDataPath Like "?:\*" Then
                    mDataPath = clsComm.xFormat(Trim(vAcct(0)), clsComm.iDataFormat.iString) & "\" & mDataPath
                End If
                mFormInfo.MyP8Client.ConnectionString = _
                       DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDataPath, "", "", "", "", "", "", "", "")
                ' Node text such as "CODE|Name" gives "Name" as the company name; text without a
                ' bar is used whole.
                If InStr(TVItems.Nodes.Item(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes.Item(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes.Item(i).Text)
                End If

                OnTranBatch()
            End If
        Next

        ' Called once after every checked set has been batched.
        OnTranBatchOK()

    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)

        On Error GoTo Err

        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType
        Dim tmpDB As DataTable = Nothing
        ' An empty selection leaves the tree as the first base call left it.
        If IsNothing(sFile) Or sFile = "" Then Exit Sub

        m_sFile = sFile

        ' Account style reads the encoded account file; any other style treats sFile as one data
        ' folder.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            tmpDB = OnLoadAcctFile(m_sFile)
        Else
            tmpDB = OnLoadDataFile(m_sFile)
        End If
        MyBase.OnLoadTree(tmpDB)

        '提前载入第一个帐套信息.
        Call OnSelectFristAcct(TVItems)

        Exit Sub
' Any failure while loading shows the error text instead of raising it.
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        On Error GoTo Err

        MyBase.OnLoadTreeItem(Nothing)

        ' Only account nodes, whose Tag is a DataRow, rebuild their children; other nodes just go
        ' on to the base call.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
            e.Nodes.Clear()
            m_sFile = vAcct.Item(2)

            '加载年度,期间.当前帐套下
            mDataPath = clsComm.xFormat(Trim(vAcct(2)), clsComm.iDataFormat.iString)
            ' Only a drive-letter path such as "D:\x" counts as absolute; e.g. column 0 "C:\JTP"
            ' and path "DATA01" give "C:\JTP\DATA01".
            If Not mDataPath Like "?:\*" Then
                mDataPath = clsComm.xFormat(Trim(vAcct(0)), clsComm.iDataFormat.iString) & "\" & mDataPath
            End If
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, mDataPath)
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' Years are loaded before periods because the period scan uses the begin year held in
            ' mFormInfo.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' A template DBF is copied to the temp folder, the account file is decoded into it, and the
    ''' copy is queried for set names and paths.
    ''' </summary>
    Function OnLoadAcctFile(ByVal sAcctFile As String) As DataTable

        On Error GoTo Err

        Dim tmpDB As DataTable = Nothing
        Dim sTmpFile As String = System.IO.Path.GetTempPath & "JTPTZXX.dbf"
        ' Removes the copy from any earlier load so the decode starts from the template.
        If System.IO.File.Exists(sTmpFile) Then Kill(sTmpFile)
        FileCopy(Application.StartupPath & "\Support\JTP\JTPTZXX.dbf", sTmpFile)

        OnDecodeDB(sAcctFile, sTmpFile)

        m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, System.IO.Path.GetTempPath)

        ' Puts the account file's folder in as a literal first column, so OnLoadTreeItem can
        ' anchor relative set paths to it.
        Dim sSQL As String = "SELECT '" & xGetPathName(sAcctFile) & "'"
        sSQL = sSQL & ",NAME"
        sSQL = sSQL & ",PATH "
        sSQL = sSQL & " FROM JTPTZXX"
        sSQL = sSQL & " order by 2"


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Return mFormInfo.MyP8Client.GetDataTable

' On error the message is shown and Nothing is returned, which OnLoadTree passes on to the base.
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        Return tmpDB

    End Function

    ''' <summary>
    ''' Treats sFile as a folder and returns a one-row set table, or Nothing if the folder does not
    ''' exist.
    ''' </summary>
    Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err

        Dim tmpDB As DataTable = Nothing

        If Not IO.Directory.Exists(sFile) Then
            Return tmpDB
        End If

        Dim tmpDR As DataRow
        Dim sInfo As String

        tmpDB = New DataTable
        tmpDB.Columns.Add("FCode")
        tmpDB.Columns.Add("FName")
        tmpDB.Columns.Add("FDWMC")

        m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sFile)
        ' m_sConn is set on the line above because OnGetInfo opens its own client with it.
        sInfo = OnGetInfo("THEDATE", "NAME")

        tmpDR = tmpDB.NewRow
        tmpDR("FCode") = ""
        ' The folder name gets "|" and the company name from THEDATE.NAME when that is not empty,
        ' matching the bar split in OnLoadTreeItem.
        tmpDR("FName") = IIf(sInfo <> "", xGetFileNameWOExt(sFile) & "|" & sInfo, xGetFileNameWOExt(sFile))
        ' FDWMC is the third column, read as vAcct(2); being a full path, it is used without
        ' joining.
        tmpDR("FDWMC") = sFile
        tmpDB.Rows.Add(tmpDR)

        Return tmpDB

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        Return tmpDB
    End Function

    ''' <summary>
    ''' Ignores its arguments and looks for JZMC&lt;year&gt;.FPT from 1949 to 2099; the first and
    ''' last found set the range, so 2018 and 2020 give 2018 to 2020 even if 2019 is missing.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        On Error GoTo Err

        Dim arrPeriod As New ArrayList
        Dim iPeriod As Integer

        Dim i As Long
        Dim sFile As String
        For i = 1949 To 2099
            sFile = mDataPath & "\JZMC" & i & ".FPT"
            If IO.File.Exists(sFile) Then
                iPeriod = CInt(i)
                If iPeriod > 0 Then
                    arrPeriod.Add(iPeriod)
                End If
            End If
        Next i

        If arrPeriod.Count <> 0 Then
            MyBase.OnLoadYear(CInt(arrPeriod(0)), CInt(arrPeriod(arrPeriod.Count - 1)))
        Else
            ' With no year file, the base range is never set.
            MsgBox("无可用的帐套文件!", MsgBoxStyle.Critical, "")
        End If
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Ignores its argument; a month is listed when JZPZ&lt;year&gt;&lt;mm&gt; exists with or
    ''' without .DBF, e.g. JZPZ202003 for March 2020.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)

        Dim i As Long
        Dim sFile, sFile1 As String
        Dim tmpArr As New ArrayList

        CurYear = mFormInfo.iBegYear

        ' The extensionless year file is the input OnInitData decodes, so its presence switches
        ' the queries to the decoded undated tables.
        mDataLock = IO.File.Exists(mDataPath & "\JZMC" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0))

        For i = 1 To 12
            sFile = mDataPath & "\JZPZ" & CurYear & Format(i, "00")
            sFile1 = sFile & ".DBF"


            If IO.File.Exists(sFile) Or IO.File.Exists(sFile1) Then
                tmpArr.Add(i)
            End If
        Next i
        MyBase.OnLoadPeriod(tmpArr)

    End Function

    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False

        ' Writes 12 accounting periods for CurYear; like each step below, it returns False on
        ' failure or a stop and advances the progress bar only on success.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean

        Dim stmp As String = ""

        OnTranProjectType = False
        ' Resets the item column count before the item-type export.
        iMaxProjectCount = 1

        stmp = "SELECT 核算编号"
        stmp = stmp & " ,核算类别"
        stmp = stmp & " from 核算类别" & CurYear
        stmp = stmp & " order by 1"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, stmp, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean

        Dim stmp As String = ""

        OnTranProject = False

        ' The constant columns fill the remaining fields the item layout expects.
        stmp = "SELECT 核算编号"
        stmp = stmp & ",项目编号"
        stmp = stmp & ",核算项目"
        stmp = stmp & ",''"
        stmp = stmp & ",'1'"
        stmp = stmp & ",'1'"
        stmp = stmp & " from 核算项目" & CurYear
        stmp = stmp & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, stmp, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim stmp As String = ""

        OnTranAccount = False

        stmp = "select kmbh"
        stmp = stmp & ",kmmc"
        stmp = stmp & ",kmxz"
        ' Balance side 2 is written as '-1' and every other value as ' 1'.
        stmp = stmp & ",iif(Yefl=2,'-1',' 1') "
        stmp = stmp & ",HSBH"
        ' With mDataLock the decoded JZMC copy is read; otherwise JZMC<year>.
        stmp = stmp & " from jzmc" & IIf(mDataLock, "", CurYear)
        ' Rows with an empty account name are skipped.
        stmp = stmp & " where kmmc<>''order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, stmp, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean
        Dim stmp As String = ""

        OnTranGLBal = False

        Dim i, k As Integer

        ' In this mode there is one query per period; the opening balance of period i is Ncye plus
        ' j-d for months 1 to i-1, e.g. for i=3 (Ncye + j1 - d1 + j2 - d2) with the side sign
        ' applied.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '不合计年初数，月数据填发生数
            For i = BegPeriod To EndPeriod
                stmp = ""
                stmp = "select kmbh"
                stmp = stmp & " ," & i
                stmp = stmp & " ,(Ncye "

                For k = 1 To i - 1
                    stmp = stmp & " +  j" & k & " - d" & k
                Next k

                stmp = stmp & ") * iif(Yefl=2,-1,1)"

                stmp = stmp & " ,(Ncsl "

                For k = 1 To i - 1
                    stmp = stmp & " +  jsl" & k & " - dsl" & k
                Next k

                stmp = stmp & ") * iif(Yefl=2,-1,1)"

                stmp = stmp & ",j" & i
                stmp = stmp & ",d" & i
                stmp = stmp & ",jsl" & i
                stmp = stmp & ",dsl" & i
                stmp = stmp & " from jzmc" & IIf(mDataLock, "", CurYear)
                stmp = stmp & " where kmmc<>''"
                stmp = stmp & " order by 1"

                ' Only the first period passes False for the sixth argument; later periods pass
                ' True.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, stmp, pAvi, False, 1, "") Then
                        GoTo ErrProc
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, stmp, pAvi, True, 1, "") Then
                        GoTo ErrProc
                    End If
                End If
            Next i
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else

            ' Other mode: a single query brings balances forward to BegPeriod; if BegPeriod is 1
            ' no month terms are added and Ncye is used alone.
            stmp = "select kmbh"
            ' The union lines up only while this count equals the single 项目编号 column below.
            ' iMaxProjectCount is set to 1 in OnMyTranProc and OnTranProjectType.
            For i = 1 To iMaxProjectCount
                stmp = stmp & ",''"
            Next i

            stmp = stmp & " ,(Ncye "

            For k = 1 To BegPeriod - 1
                stmp = stmp & " +  j" & k & " - d" & k
            Next k

            stmp = stmp & ") * iif(Yefl=2,-1,1)"


            stmp = stmp & " ,(Ncsl "

            For k = 1 To BegPeriod - 1
                stmp = stmp & " +  jsl" & k & " - dsl" & k
            Next k

            stmp = stmp & ") * iif(Yefl=2,-1,1)"

            stmp = stmp & " from jzmc" & IIf(mDataLock, "", CurYear)
            stmp = stmp & " where kmmc<>''"

            ' Account rows with a blank item column are joined by item balances from 核算金额<year>
            ' that are matched on KMBH.
            stmp = stmp & vbCrLf & " union all"

            stmp = stmp & " select k.kmbh"
            stmp = stmp & " ,h.项目编号"

            stmp = stmp & " ,(h.年初数 "

            For k = 1 To BegPeriod - 1
                stmp = stmp & " +  h.j" & k & " - h.d" & k
            Next k

            stmp = stmp & ")* iif(k.Yefl=2,-1,1)"

            stmp = stmp & ",(h.sl年初数 "

            For k = 1 To BegPeriod - 1
                stmp = stmp & " +  h.jsl" & k & " - h.dsl" & k
            Next k

            stmp = stmp & ")* iif(k.Yefl=2,-1,1)"

            stmp = stmp & " from jzmc" & IIf(mDataLock, "", CurYear) & " k"
            stmp = stmp & " ,核算金额" & CurYear & " h"
            stmp = stmp & " where h.KMBH=k.KMBH"
            stmp = stmp & vbCrLf & " Order By 1"

            ' With one item column this gives "Order By 1,2".
            For i = 1 To iMaxProjectCount
                stmp = stmp & "," & i + 1
            Next i

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, stmp, pAvi, False, iMaxProjectCount, "") Then
                GoTo ErrProc
            End If


            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If

        OnTranGLBal = True

Exit Function
' Any failed export jumps here and returns False.
ErrProc:
    End Function

    ''' <summary>
    ''' Joins one select per period with union all; the table is jzpz&lt;mm&gt; under mDataLock
    ''' (OnInitData's decoded names) or jzpz&lt;year&gt;&lt;mm&gt;, e.g. jzpz202001 and jzpz202002.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim stmp As String = ""
        Dim i As Integer

        OnTranGLVoucher = False

        stmp = ""
        For i = BegPeriod To EndPeriod
            Dim tmp As String = "jzpz" & IIf(mDataLock, "", CurYear) & Format(i, "00")
            stmp = stmp & "SELECT ''"
            stmp = stmp & ",rq"
            ' The period number is a literal column, because a row's month comes from its table
            ' name.
            stmp = stmp & "," & i
            stmp = stmp & ",LB"
            stmp = stmp & ",Pzbh"
            stmp = stmp & ",fj"
            stmp = stmp & ",kmbh"
            stmp = stmp & ",xmbh"
            stmp = stmp & ",Zy"
            stmp = stmp & ",Jj"
            stmp = stmp & ",Dj"
            stmp = stmp & ",Ssl"
            stmp = stmp & ",Fsl"
            stmp = stmp & ",Zdry"
            stmp = stmp & " FROM " & tmp
            stmp = stmp & " where Pzbh <> ''"
            If i < EndPeriod Then
                stmp = stmp & vbCrLf & " union all "
            End If
        Next i
        ' Sorted by date, voucher type and voucher number; vouchers with an empty number are left
        ' out.
        stmp = stmp & vbCrLf & " order by 2,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, stmp, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    Public Overrides Function OnMyTranProc() As Boolean

        On Error GoTo Err

        OnMyTranProc = False

        ' Picks up the year and period range currently chosen before any export step runs.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' The account, balance and voucher exports always carry one item column.
        iMaxProjectCount = 1

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is inclusive, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' Must run before the queries so the decoded undated tables exist when mDataLock is set.
        OnInitData(CurYear, BegPeriod, EndPeriod)

        ' A step runs only when its file type is selected; a skipped step does not stop the ones
        ' after it.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then GoTo StepFailed
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then GoTo StepFailed
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then GoTo StepFailed
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then GoTo StepFailed
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then GoTo StepFailed
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then GoTo StepFailed
        End If
        mExportClass.OnExportOK()

        OnAfterExport()
        OnMyTranProc = True

        Exit Function
StepFailed:
        ' A failed or stopped step ends the export without OnExportOK; the decoded copies are
        ' still removed.
        OnAfterExport()
        Exit Function
Err:
        ' Unexpected errors are written to the export folder's log, and the result stays False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
    End Function

    Private Function fn_TbName(ByVal sTbName As String, Optional ByVal sAlias As String = "") As String
        ' E.g. "jzmc", year 2020 and alias "k" give "jzmc2020 k".
        Return sTbName & Format(CurYear, "0000") & IIf(sAlias <> "", " " & sAlias, "")
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Compares the enum's numeric value with the selected file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function xGetParentDirectory(ByVal sPath As String) As String

        On Error Resume Next

        Dim strPath As String = ""
        ' One trailing backslash is removed first, so "C:\A\B\" yields "C:\A".
        If Strings.Right(sPath, 1) = "\" Then sPath = Strings.Left(sPath, Len(sPath) - 1)

        ' A path with no backslash leaves the function without assigning a result.
        If InStr(1, sPath, "\") = 0 Then
            strPath = ""
            Exit Function
        End If

        strPath = Strings.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        xGetParentDirectory = strPath

    End Function

    Private Function xGetPathName(ByVal sFile As String)
        On Error Resume Next

        ' Gives the folder of a file path, e.g. "C:\A\TZXX" gives "C:\A".
        xGetPathName = xGetParentDirectory(sFile)


    End Function

    Private Sub OnDecodeDB(ByVal sSource As String, ByVal sDest As String)
        ' Runs the bundled converter hidden and waits for it to finish, so the destination file is
        ' complete before anything queries it.
        Shell(Application.StartupPath & "\Support\JTP\COMDBF.exe @@J," & sSource & "," & sDest, AppWinStyle.Hide, True)

    End Sub

    ''' <summary>
    ''' Uses its own client on m_sConn and returns the first value of the field; after an error the
    ''' result is Nothing, which OnLoadDataFile's "" comparison treats as empty.
    ''' </summary>
    Private Function OnGetInfo(ByVal sTable As String, ByVal sField As String) As String

        On Error GoTo Err

        Dim p8 As New P8Client(m_DataBaseType)

        Dim sRet As String = ""

        Dim ssql As String = "select " & sField
        ssql = ssql & " from " & sTable
        p8.ConnectionString = m_sConn
        p8.CommandText = ssql
        Return CStr(clsComm.xFormat(p8.GetValue.ToString, clsComm.iDataFormat.iString))

Err:
    End Function

    Private Sub OnInitData(ByVal iYear As Long, ByVal iBegPeriod As Long, ByVal iEndPeriod As Long)
        On Error Resume Next

        ' Decoding is needed only for the extensionless layout; otherwise the year tables are read
        ' directly.
        If Not mDataLock Then Exit Sub

        Dim i As Long
        Dim sFile As String

        sFile = mDataPath & "\JZMC.DBF"
        ' A template table is copied into place, then the year's memo file is copied to JZMC.FPT,
        ' and the encoded year table is decoded into the template.
        FileCopy(Application.StartupPath & "\Support\JTP\JZMC.DBF", sFile)
        FileCopy(mDataPath & "\JZMC" & iYear & ".FPT", mDataPath & "\JZMC.FPT")
        OnDecodeDB(mDataPath & "\JZMC" & iYear, sFile)

        ' Each chosen period gets its own JZPZ<mm>.DBF, the undated name the voucher query uses
        ' under mDataLock.
        For i = iBegPeriod To iEndPeriod
            sFile = mDataPath & "\JZPZ" & Format(i, "00") & ".DBF"
            FileCopy(Application.StartupPath & "\Support\JTP\JZPZ.DBF", sFile)

            OnDecodeDB(mDataPath & "\JZPZ" & iYear & Format(i, "00"), sFile)
        Next

    End Sub

    Private Sub OnAfterExport()
        On Error Resume Next

        '删除临时文件
        Kill(mDataPath & "\JZMC.DBF")
        Kill(mDataPath & "\JZMC.FPT")
        Dim i As Long
        For i = 1 To 12
            Kill(mDataPath & "\JZPZ" & Format(i, "00") & ".DBF")
        Next

    End Sub
End Class
