' Reads an accounting data set kept as FoxPro .dbf files in one folder and writes it out as
' period, project type, project, account, balance and voucher export files. OnP8Start sets the
' form up as a folder-based FoxPro source. OnLoadTree turns the chosen folder into a single
' account row. Selecting that row fills the year and period lists from the names of its zc files.
' OnTranProc connects to each checked account's folder and runs the batch, and OnMyTranProc runs
' the selected export steps in a fixed order, stopping at the first that fails; vAcct, the year
' and period fields and pAvi are the state those steps share.
Imports CommLib
Imports p8Form
Imports SysProg
Imports System.Data
Imports System.Math
Imports System.IO

Public Class frmHFTVfp
    Dim mFormInfo As New clsForm
    ''' <summary>
    ''' The account row being worked on, with its folder path at index 3 (File1). It is set when a
    ''' tree node is selected and set again for each checked node during transfer.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These are copied from the globals when the form is built and copied again at the start of
    ''' OnMyTranProc, so the export steps use the values current at that point.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim m_sConn As String
    ''' <summary>
    ''' Only OnTranProjectType resets this to 0. It is passed on to the account, the non-period
    ''' balance and the voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_YearPeriod
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}
        ' The data source is a folder path rather than a single file; OnLoadDataFile returns
        ' Nothing for anything that is not an existing directory.
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "请选择账套文件(*.dbf)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo err_Renamed
        Dim vp As Object

        Exit Function
err_Renamed:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_Renamed

        Exit Function
err_Renamed:
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_Renamed

        ' If the loader fails, a message is shown and the result stays Nothing, which OnLoadTree
        ' treats as nothing to load.
        OnLoadAcctFile = OnLoadDataFile(sFile)
        Exit Function
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo err_Renamed
        ' sFile must be an existing folder; otherwise Nothing comes back and the tree stays empty.
        If Not System.IO.Directory.Exists(sFile) Then Return Nothing

        ' The table always has exactly one row, because the folder itself is the only account.
        ' Other methods read this row by index, so the column order matters: 1 is the name shown
        ' in the tree and 3 is the folder path.
        Dim dtTmp As New DataTable
        dtTmp.TableName = "AcctData"
        dtTmp.Columns.Add("AcctNum")
        dtTmp.Columns.Add("AcctName")
        dtTmp.Columns.Add("DataBase")
        dtTmp.Columns.Add("File1")
        dtTmp.Columns.Add("File2")

        Dim rowTmp As DataRow

        rowTmp = dtTmp.NewRow()
        rowTmp("AcctNum") = 1
        rowTmp("AcctName") = clsComm.xGetFileNameWOExt(sFile)
        rowTmp("DataBase") = clsComm.xGetFileNameWOExt(sFile)
        rowTmp("File1") = sFile
        rowTmp("File2") = sFile
        dtTmp.Rows.Add(rowTmp)

        Return dtTmp
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo err_Renamed
        Dim YearTmp As Integer
        Dim sFileName As String
        Dim arrTmp As New ArrayList
        Dim sPath As String
        Dim i As Integer

        MyBase.OnLoadYear(0, 0)

        sPath = Trim(vAcct.Item(3))
        ' File names are read as zc + four-digit year + two-digit period, e.g. zc202303.dbf. This
        ' pattern only finds years that start with 20.
        sFileName = Dir(sPath + "\zc20*.dbf")

        Do While sFileName <> ""
            ' Characters 2 to 5 give the year, so zc202303.dbf yields 2023. If those four
            ' characters are not digits, the conversion fails and control drops into the handler.
            YearTmp = sFileName.Substring(2, 4)
            ' Each year is kept once, however many period files it has.
            If YearTmp > 0 And arrTmp.Contains(YearTmp) = False Then
                arrTmp.Add(YearTmp)
            End If
            sFileName = Dir()
        Loop
        If arrTmp.Count > 0 Then
            Dim bt, ed As Integer
            ' Only the lowest and highest years are passed on: files for 2021 and 2023 give the
            ' range 2021 to 2023 even when 2022 has none.
            arrTmp.Sort()
            bt = arrTmp(0)
            ed = arrTmp(arrTmp.Count - 1)
            MyBase.OnLoadYear(bt, ed)
        Else
            CommLib.ModPub.MsgBox("无可用的年度!", MsgBoxStyle.Critical, "")
        End If

        Exit Function
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_Renamed
        Dim arrPer As New ArrayList
        Dim i As Integer
        Dim sFileName As String
        Dim PeriodTmp As Integer
        Dim iYear As Integer
        MyBase.OnLoadPeriod(Nothing)

        ' Periods are scanned only for the begin year held in the form info.
        iYear = mFormInfo.iBegYear
        sFileName = Dir(vAcct.Item(3) & "\zc" & iYear & "*.dbf")
        Do While sFileName <> ""
            ' Characters 6 and 7 give the period, so zc202303.dbf yields 3; a 00 suffix is dropped
            ' by the > 0 test.
            PeriodTmp = sFileName.Substring(6, 2)
            If PeriodTmp > 0 And arrPer.Contains(PeriodTmp) = False Then
                arrPer.Add(PeriodTmp)
            End If
            sFileName = Dir()
        Loop
        If arrPer.Count > 0 Then
            ' Dir gives no sorted order; the first and last periods are the begin and the end.
            arrPer.Sort()
            MyBase.OnLoadPeriod(arrPer)
        Else
            CommLib.ModPub.MsgBox("无可用的期间!", MsgBoxStyle.Critical, "")
        End If

        Exit Function
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err_Renamed
        Dim dt As DataTable
        Dim i As Integer
        Dim n As TreeNode

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        dt = OnLoadAcctFile(sFile)
        If IsNothing(dt) Then Exit Sub
        For i = 0 To dt.Rows.Count - 1
            ' The node text is the account name (column 1). The whole row goes into Tag, where
            ' OnLoadTreeItem and OnTranProc read it back.
            n = TVItems.Nodes.Add(dt.Rows.Item(i).Item(1))
            n.Tag = dt.Rows.Item(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        Exit Sub
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo err_Renamed
        ' A node whose Tag is Nothing raises an error here, which the handler reports.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' Years are loaded before periods because OnLoadPeriod scans for the year held in
            ' mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct(1)
        End If

        Exit Sub
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "")
        Exit Sub
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        Dim iAcct As Integer
        Dim pStep As clsProStep

        If Not OnCheckInput() Then Exit Function

        ' pAvi is shared by every OnTran step. Each step checks it for a stop request and adds one
        ' step to it.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        pStep = New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)

        For iAcct = 0 To TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes.Item(iAcct).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(iAcct).Tag), "", TVItems.Nodes(iAcct).Tag)
                sCompanyName = vAcct(1)

                ' The connection points at the account's folder, so the SQL in the export steps
                ' names each .dbf there as a table, e.g. zc202303 or to202303.
                mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), "", "", "", "", "", "", "", "")

                OnTranBatch()
            End If
        Next
        OnTranBatchOK()

        Exit Function
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim pTmp As Integer
        Dim bOK As Boolean
        Dim bTmp As Boolean = False

        ' The year and period are refreshed from the globals here so that every later step works
        ' on the same range.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bTmp = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") Then Exit Function
        pAvi.xAddStep()

        '1-基本资料
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' The steps run in this fixed order, and each is skipped unless its file type was
            ' selected. The first step that fails ends the method, leaving the result False and
            ' OnExportOK uncalled.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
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

        OnMyTranProc = True

        Exit Function
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim pTmp As Integer
        Dim bOK As Boolean

        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim pTmp As Integer
        Dim bOK As Boolean

        OnTranProjectType = False

        ' If this step is not selected, the field keeps its earlier value, which is 0 on a new
        ' form.
        iMaxProjectCount = 0
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim pTmp As Integer
        Dim bOK As Boolean

        OnTranProject = False

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String
        OnTranAccount = False

        ' This builds one row per account level from mx-km. The code joins KM1 to KM5 with dots,
        ' the name comes from the matching HZKM column, the third column is the first character of
        ' KM1, and the fourth is -1 when lb is 'F' and 1 otherwise. A level appears only where its
        ' own KM column is non-empty, so KM1 '1001' with KM2 '01' gives the codes 1001 and
        ' 1001.01.
        sSql = "select distinct KM1,HZKM1,left(KM1,1),iif(lb='F',-1,1),0 from mx-km "
        sSql += " union all select distinct KM1 +'.'+ KM2 ,HZKM2,left(KM1,1),iif(lb='F',-1,1),0 from mx-km where KM2 <> '' "
        sSql += " union all select distinct KM1 +'.'+ KM2 +'.'+ KM3 ,HZKM3,left(KM1,1),iif(lb='F',-1,1),0 from mx-km where KM3 <> '' "
        sSql += " union all select distinct KM1 +'.'+ KM2 +'.'+ KM3 +'.'+ KM4 ,HZKM4,left(KM1,1),iif(lb='F',-1,1),0 from mx-km where KM4 <> '' "
        sSql += " union all select distinct KM1 +'.'+ KM2 +'.'+ KM3 +'.'+ KM4 +'.'+ KM5 ,HZKM5,left(KM1,1),iif(lb='F',-1,1),0 from mx-km where KM5 <> '' "
        ' Sorting by code puts each parent ahead of its children, since 1001 sorts before 1001.01.
        sSql += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim sFrom As String
        Dim i As Integer

        OnTranGLBal = False

        If Not clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Opening balances come from the begin period's table alone; year 2023 and period 3
            ' read to202303. QCYE is summed at four code levels built as in OnTranAccount.
            sSql = "select KM1,sum(QCYE),0 from to" + CStr(CurYear) + BegPeriod.ToString("00") + " group by KM1 "
            sSql += " union all select KM1+'.'+KM2,sum(QCYE),0 from to" + CStr(CurYear) + BegPeriod.ToString("00") + " where KM2<>'' group by KM1,KM2 "
            sSql += " union all select KM1+'.'+KM2+'.'+KM3,sum(QCYE),0 from to" + CStr(CurYear) + BegPeriod.ToString("00") + " where KM3<>'' group by KM1,KM2,KM3 "
            sSql += " union all select KM1+'.'+KM2+'.'+KM3+'.'+KM4,sum(QCYE),0 from to" + CStr(CurYear) + BegPeriod.ToString("00") + " where KM4<>'' group by KM1,KM2,KM3,KM4 "
            sSql += " order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped() Then
                Exit Function
            End If
            pAvi.xAddStep()
        Else
            For i = BegPeriod To EndPeriod
                ' Period i opens with QCYE of its own table (to + year + period) and moves by the
                ' debits and credits of its voucher file, where it has one; summed at the same four
                ' levels.
                sFrom = "select KM1,KM2,KM3,KM4,QCYE,0 as hzjf,0 as hzdf from to" + CStr(CurYear) + i.ToString("00")
                ' The voucher file is optional. Without it, the period still exports its opening
                ' balances with zero debits and credits.
                If File.Exists(vAcct.Item(3) & "\zc" & CurYear & i.ToString("00") & ".dbf") Then sFrom += " union all select KM1,KM2,KM3,KM4,0,hzjf,hzdf from zc" + CStr(CurYear) + i.ToString("00")
                sFrom = " from (" + sFrom + ") b "
                sSql = "select KM1," & i & ",sum(QCYE),0,sum(hzjf),sum(hzdf),0,0" + sFrom + " group by KM1 "
                sSql += " union all select KM1+'.'+KM2," & i & ",sum(QCYE),0,sum(hzjf),sum(hzdf),0,0" + sFrom + " where KM2<>'' group by KM1,KM2 "
                sSql += " union all select KM1+'.'+KM2+'.'+KM3," & i & ",sum(QCYE),0,sum(hzjf),sum(hzdf),0,0" + sFrom + " where KM3<>'' group by KM1,KM2,KM3 "
                sSql += " union all select KM1+'.'+KM2+'.'+KM3+'.'+KM4," & i & ",sum(QCYE),0,sum(hzjf),sum(hzdf),0,0" + sFrom + " where KM4<>'' group by KM1,KM2,KM3,KM4 "
                sSql += " order by 1"
                ' The sixth argument is False only for the first period and True for every later
                ' one. Here 1 is passed where the other exports pass iMaxProjectCount.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped() Then
                    Exit Function
                End If
            Next
            ' A single progress step covers the whole loop rather than one step per period.
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        Dim sFile As String

        For i = BegPeriod To EndPeriod
            ' Periods with no zc file are left out of the union, and the remaining ones are joined
            ' with union all.
            sFile = vAcct.Item(3) & "\zc" & CurYear & i.ToString("00") & ".dbf"
            If File.Exists(sFile) Then
                If sSql <> "" Then
                    sSql += " union all "
                End If
                ' HZRQ is read as YYYYMMDD, so 20230315 becomes 2023-03-15 and the third column
                ' holds the period '03'. The account code joins up to four KM levels with dots,
                ' adding each level only when it is non-empty.
                sSql += "select '',left(HZRQ,4)+'-'+substr(HZRQ,5,2)+'-'+right(HZRQ,2), substr(HZRQ,5,2),pzlb,hzpdh,hzfj,KM1+iif(KM2<>'','.'+KM2,'')+iif(KM3<>'','.'+KM3,'')+iif(KM4<>'','.'+KM4,''),hzzy,hzjf,hzdf,0,0,name from zc" + CStr(CurYear) + i.ToString("00")
            End If
        Next
        ' Rows are sorted by period, then pzlb, then hzpdh, then the formatted date.
        sSql += " order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tests whether the given file type is among those chosen for export, so OnMyTranProc can
        ' skip the step when it is not.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
