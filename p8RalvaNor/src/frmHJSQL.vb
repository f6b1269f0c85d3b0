' Lists the accounting sets found on a SQL Server instance as checkable tree nodes and exports
' each checked set to export files through the shared export class. The tree loaders build
' DataRows, and each node's Tag holds one of them. Selecting a node copies its row into vAcct and
' reloads the year and period lists from that set's database. OnTranProc then runs a batch per
' checked node, and OnMyTranProc writes the define file followed by periods, project types,
' projects, accounts, opening balances and vouchers, in that order. These steps share vAcct,
' CurYear/BegPeriod/EndPeriod, the progress object pAvi and the P8Client connection string, which
' must be set before each batch.
Imports p8Form
Imports CommLib
Imports System.IO
Imports SysProg
Imports CommLib.clsExportTran
Imports CommLib.DBExpand

Public Class frmHJSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Configuration handed to the base form; its P8Client is the one connection object that every
    ''' loader and export step re-points by setting ConnectionString.
    ''' </summary>
    Private mFormInfo As New clsForm

    Private m_sFile As String
    ''' <summary>
    ''' Row from the chosen or checked tree node, read by index: 0 set number, 1 name, 3 database
    ''' used for the connection, 4 database holding the subject table (column 4 exists only in rows
    ''' built by OnLoadAcctMore).
    ''' </summary>
    Private vAcct As DataRow
    Dim pAvi As clsProgress

    ''' <summary>
    ''' Start from the base values when the form is created; OnMyTranProc refreshes them at the
    ''' start of each export run.
    ''' </summary>
    Private CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    Private iMaxProjectCount As Integer ' 项目在目路最大数

    Private dict As Dictionary(Of String, Object)
    Private mZTNO As String 'zztongji
    Private vProjKey() As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and again after mFormInfo is filled. The filled
        ' settings limit the form to the multi-year/period collect type, finance export only and
        ' SQL Server only.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_MultiYearPeriod
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' No search results are offered.
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Empty path returns Nothing. Any error is shown in a message box and the function then
    ''' returns its default, Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        If sFile = "" Then Return Nothing
        Return OnLoadDataFile(sFile)
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Connects with sFile as the database and turns each non-empty name in SYS000 into a row. A
    ''' missing file, or a query that returns no rows, leaves the result Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tbl As DataTable = Nothing, sSQL As String
        If Not File.Exists(sFile) Then Exit Function
        m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        sSQL = "select name from SYS000"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dtTemp As New DataTable
        dtTemp = mFormInfo.MyP8Client.GetDataTable()

        Dim dt As New DataTable
        dt.TableName = "SQLData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("DispName")
        dt.Columns.Add("Database")
        If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            ModPub.MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")

        Else


            For i As Integer = 0 To dtTemp.Rows.Count - 1
                If clsComm.xFormat(dtTemp.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim row As DataRow = dt.NewRow
                    ' The number comes from the source row index, not a running count, so blank
                    ' names leave gaps: names at source rows 0 and 2 become "001" and "003".
                    row("ZtBh") = Format(i + 1, "000")
                    row("ZtName") = clsComm.xFormat(dtTemp.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    row("DispName") = clsComm.xFormat(dtTemp.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    row("Database") = sFile
                    dt.Rows.Add(row)
                End If
            Next
            tbl = dt

        End If
        Return tbl
    End Function
    ''' <summary>
    ''' Finds every database containing an hfactory table and reads code, name and unit from each
    ''' one, one row per record. DBName2 keeps the database where hfactory was found, and sConn is
    ''' built for that database. If nothing is found, or an error occurs, it shows a message and
    ''' returns Nothing.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim i As Integer, j As Integer
        Dim tbl As DataTable = Nothing, sCon As String, sSQL As String
        Dim row As DataRow
        Dim dtData As New DataTable
        Dim dat As New ArrayList
        Dim rtn As DataTable = tbl

        sCon = xGetConntionString(ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        ' Only the first element of the search result is used, as a table whose first column is a
        ' database name.
        tbl = xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "hfactory", 0)(0)
        If tbl Is Nothing OrElse tbl.Rows.Count = 0 Then
            ModPub.MsgBox("无鸿嘉财务帐套！", MsgBoxStyle.Information, "")
            Return rtn
        End If
        dtData.TableName = "AcctData"
        dtData.Columns.Add("AcctNum")
        dtData.Columns.Add("AcctName")
        dtData.Columns.Add("DispName")
        dtData.Columns.Add("DBName")
        dtData.Columns.Add("DBName2")
        dtData.Columns.Add("sConn")

        For i = 0 To tbl.Rows.Count - 1
            ' The database name is bracket-quoted with "]" doubled, so a name such as a]b becomes
            ' [a]]b] and stays one identifier.
            sSQL = "select  code,name,unit from [" & Replace(tbl.Rows(i)(0).ToString(), "]", "]]") & "].dbo.hfactory  order by 1"
            mFormInfo.MyP8Client.CommandText = sSQL
            Dim dat1 As Object = xSQL_GetRows(mFormInfo.MyP8Client, "")

            ' dat1 is two-dimensional, with fields in the first dimension and records in the
            ' second, so dat1(1, j) is the name of record j.
            For j = 0 To UBound(dat1, 2)
                row = dtData.NewRow
                row("AcctNum") = dat1(0, j)
                row("AcctName") = dat1(1, j)
                row("DispName") = dat1(1, j)
                row("DBName") = dat1(2, j)
                row("DBName2") = (tbl.Rows(i)(0))
                row("sConn") = xGetConntionString(ModPub.ConfigData, m_DataBaseType, tbl.Rows(i)(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                dtData.Rows.Add(row)
            Next
        Next
        If dtData Is Nothing Or dtData.Rows.Count = 0 Then
            ModPub.MsgBox("无鸿嘉财务帐套！", MsgBoxStyle.Information, "")
            Return rtn
        End If
        Return dtData
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return rtn
    End Function

    ''' <summary>
    ''' Appends an alias after a space: ("zzk2020", "a") gives "zzk2020 a"; an empty alias returns
    ''' the table name unchanged.
    ''' </summary>
    Private Function fn_TableName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim rtn As String = sTable
        If sAliasName <> "" Then rtn &= " " & sAliasName
        Return rtn
    End Function
    ''' <summary>
    ''' The year range comes from user tables named zzk% whose last four characters are at least
    ''' 2008. The first and last sorted names give the minimum and maximum, so zzk2019 and zzk2021
    ''' give 2019..2021 whether or not zzk2020 exists. With no match it shows a message and passes
    ''' 0, 0 to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMinYear%, iMaxYear%
        Dim Rtn As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String = ""
        Dim dt As Data.DataTable
        ' Requires vAcct to be set, which OnLoadTreeItem does before calling this.
        m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        sSQL = "select right(name,4) from sysobjects where xtype='U' and name like 'zzk%' and  right(name,4)>=2008 order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMinYear% = clsComm.xFormat(dt.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            iMaxYear% = clsComm.xFormat(dt.Rows(dt.Rows.Count - 1).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        MyBase.OnLoadYear(iMinYear%, iMaxYear%)
        Return Rtn
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Rtn
    End Function

    ''' <summary>
    ''' Ignores the argument and always offers periods 1 through 13 for the first chosen year. It
    ''' also overwrites the shared iBegPeriod and iEndPeriod.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim Rtn As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer, dt As Data.DataTable = Nothing, iMinPeriod%, iMaxPeriod%
        Dim arr As New ArrayList

        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 13

        ' Runs for i = 0..12, adding 1..13.
        For i = 0 To iEndPeriod - iBegPeriod
            arr.Add(i + 1)
        Next
        MyBase.OnLoadPeriod(arr)
        Return Rtn
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Rtn
    End Function

    ''' <summary>
    ''' An eAcct collect style loads from the given file path; otherwise SQL Server scans the server
    ''' and any other database type loads from the path. Node text is column 2 (display name), and
    ''' the whole row goes in Tag for later reads by OnLoadTreeItem and OnTranProc.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As Data.DataTable = Nothing, TvN As TreeNode, i As Integer
        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(CStr(sFile))
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                dt = OnLoadAcctMore()
            Else
                dt = OnLoadDataFile(sFile)
            End If
        End If
        If dt Is Nothing Then Exit Sub
        For i = 0 To dt.Rows.Count - 1
            TvN = TVItems.Nodes.Add(dt.Rows(i)(2))
            TvN.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Years and periods depend on the selected set's database, so both are reloaded after vAcct
    ''' changes.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = vAcct(1)
        End If
    End Sub

    ''' <summary>
    ''' Each checked node is processed in tree order. Its row sets the company name, mZTNO (column
    ''' 0) and the connection before OnTranBatch runs, because the export queries use that
    ''' connection. OnTranBatchOK is called once, after all checked nodes.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function
        Dim i As Integer
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pro As New clsProStep(Me)
        ' The progress bar's step count comes from clsProStep before any batch runs.
        pAvi.xSetProgressStep(pro.OnGetSetp, 0)
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' m_sConn is built for each checked account, as OnLoadYear builds it.
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        ' Returns False as soon as any step fails or the user stops the progress bar. OnExportOK
        ' is reached only after every selected step succeeds.
        OnMyTranProc = False
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath : iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, _
                                              sExportPath, _
                                              mFormInfo.eDataBaseType, _
                                              iExportInfo, _
                                              EndPeriod - BegPeriod + 1, _
                                              CurYear, _
                                              BegPeriod, _
                                              EndPeriod, "!!!!!", 0, 0, "", "") Then
            Exit Function

        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '************************科目**********************
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' Reset for each account before the project-type, project and later exports, all of
            ' which receive it.
            iMaxProjectCount = 0
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function  '项目大类
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '项目
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目表
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function ' 期初科目余额
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function ' 凭证表
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the list of file types selected for
        ' export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Always writes 13 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 13, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then    '是否出错了  
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim sSQL As String = ""

        ' Passes empty query text and False for the Boolean argument.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
        Exit Function
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim sSQL As String = ""

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Builds the chart of accounts from cwsubject in the database named in vAcct(4), one union
    ''' branch per level. A level is chosen by how many of code1..code3 are non-empty, and the parts
    ''' are joined with dots: code 1001 with code1 01 gives "1001.01". The first digit is the
    ''' account nature. The direction is 1 when that digit is 1 or 4 and -1 otherwise.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSQL As String = ""
        Dim sDB As String = Replace(vAcct(4).ToString(), "]", "]]")

        ' UNION without ALL also removes duplicate rows across the four levels.
        sSQL = "select distinct code,name,LEFT(code,1) 科目性质,case when LEFT(code,1)=1 or LEFT(code,1)=4 then 1 else -1 end 借贷方向,0 from [" & sDB & "].dbo.cwsubject where code1='' and code2='' and code3=''"
        sSQL &= "union select distinct code+'.'+code1,name,LEFT(code,1),case when LEFT(code,1)=1 or LEFT(code,1)=4 then 1 else -1 end ,0 " & _
                " from [" & sDB & "].dbo.cwsubject where code1 <> '' and code2='' and code3=''"
        sSQL &= "union select distinct code+'.'+code1+'.'+code2,name,LEFT(code,1),case when LEFT(code,1)=1 or LEFT(code,1)=4 then 1 else -1 end ,0 " & _
                      " from [" & sDB & "].dbo.cwsubject where code1 <> '' and code2<>'' and code3=''"
        sSQL &= "union select distinct code+'.'+code1+'.'+code2+'.'+code3,name,LEFT(code,1),case when LEFT(code,1)=1 or LEFT(code,1)=4 then 1 else -1 end ,0 " & _
                       " from [" & sDB & "].dbo.cwsubject where code1 <> '' and code2<>'' and code3<>''"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' When OnIsZZGLBal holds, it runs one query per period from BegPeriod to EndPeriod. Otherwise
    ''' it exports one opening balance per account from the previous year's rows.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        OnTranGLBal = False
        Dim sSQL As String = ""
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For i = BegPeriod To EndPeriod
                ' The period is written as two digits, so 3 becomes 03. The outer query sums the
                ' inner parts per account code.
                sSQL = "select w.科目代码," & i.ToString("00") & ",sum(w.期初金额),0,sum(w.借方金额),sum(w.贷方金额),0,0 from ("

                ' The code joins km, zm and xm, skipping empty parts: km 1001, zm empty, xm 02
                ' gives "1001.02".
                sSQL &= "SELECT km+case when zm<>'' then '.'+zm else '' end + case when xm<>'' then '.'+xm else '' end 科目代码,pzyd as 期间,0 期初金额,SUM(jfje) 借方金额,SUM(dfje) 贷方金额 " & _
                  "FROM Zzk" & CurYear & " "
                sSQL &= " where pznd = " & CurYear & " and pzyd=" & i.ToString("00") & " group by km,zm,xm,pzyd  "
                '期初部分
                sSQL &= vbCrLf & " union all" & vbCrLf

                sSQL &= "SELECT km+case when zm<>'' then '.'+zm else '' end + case when xm<>'' then '.'+xm else '' end 科目代码,pzyd as 期间,(SUM(jfje) -SUM(dfje)  ) as 期初金额,0,0 " & _
                  "FROM Zzk" & CurYear & " "
                ' The opening part takes debit minus credit from previous-year rows and from rows
                ' with an earlier period. For period 3 that means rows of periods 1 and 2.
                sSQL &= " where ( pznd = " & CurYear & "-1  or convert(int,pzyd)<" & i & ")  group by km,zm,xm,pzyd  "

                sSQL &= " ) w  group by  w.科目代码 order by w.科目代码"
                ' The Boolean argument is False only for the first period. With periods 1..3 the
                ' three calls pass False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), iMaxProjectCount, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            Next
        Else

            ' One row per account from the previous year's rows. Debit minus credit takes its sign from
            ' the account's first digit: + for 1 or 4, - otherwise.
            sSQL = "SELECT km+case when zm<>'' then '.'+zm else '' end + case when xm<>'' then '.'+xm else '' end 科目代码,(SUM(jfje)-SUM(dfje)) * (case when LEFT(km,1)=1 or LEFT(km,1)=4 then 1 else -1 end) ,0"
            sSQL &= "FROM Zzk" & CurYear & " "
            ' Only rows whose year is CurYear - 1 are read, grouped per account code.
            sSQL &= " where pznd = " & CurYear & "-1 group by km,zm,xm order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines of Zzk&lt;CurYear&gt; for the chosen year and period range. The
    ''' account code here also includes the fourth part mx, which the balance queries leave out.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False

        Dim sSQL As String = "select null"
        sSQL &= ", zzrq "
        sSQL &= ", pzyd,null,pzh,fj,km+case when zm<>'' then '.'+zm else '' end+"
        sSQL &= "case when xm<>'' then '.'+xm else '' end+case when mx<>'' then '.'+mx else '' end km,zy,jfje,dfje,0,0,zzr"

        sSQL &= " From Zzk" & CurYear & " "
        sSQL &= " where  pznd = " & CurYear
        ' pzyd is converted to int so that "03" compares as 3. With BegPeriod 1 and EndPeriod 12,
        ' period 13 is excluded.
        sSQL &= " and convert(int,pzyd) between " & BegPeriod & " and " & EndPeriod & " "
        ' Lines are ordered by period, the null column, voucher number, then date.
        sSQL &= "order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
End Class
