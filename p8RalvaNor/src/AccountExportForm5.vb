' Exports financial data from FoxPro DBF sources that the user picks as a folder, through the
' inherited export framework. Choosing a path fills the tree with a one-row account table.
' Selecting a node reads the year range from tables named kjzb plus digits, then the period range
' from that year's jzjz table. OnTranProc walks the checked nodes, points the shared client at
' each one and calls the base batch. OnMyTranProc writes the define file and then runs the enabled
' steps in a fixed order: periods, project types, projects, accounts, balances and vouchers.
Imports System.IO
Imports SysProg
Imports CommLib
Imports CommLib.DBExpand
Imports p8Form

Public Class AccountExportForm5
    Inherits p8Form.frmP8Form

    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Row of the currently selected account. Item(1) is AcctName and Item(3) is File1, the chosen
    ''' path, which is used to build every connection string.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These start from the globals when the form is constructed. OnMyTranProc reloads them before
    ''' each export, and OnLoadPeriod overwrites CurYear from Syear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed unchanged to every xExport_ToFile call.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private dict As Dictionary(Of String, Object)
    ''' <summary>
    ''' Set by OnLoadYear to the first matching year and read by OnLoadPeriod, so the year must be
    ''' loaded before the periods.
    ''' </summary>
    Dim Syear As String = ""
    ''' <summary>
    ''' The base is started once with Nothing and again after mFormInfo is set up for local DBF
    ''' files, financial export, the FoxPro provider and folder-based selection.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "请选择账套文件(*.dbf)" '不是必须的，可以根据实际情况进行设置
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrP
        Return Nothing
ErrP:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrP
        Exit Function
ErrP:
    End Function
    ''' <summary>
    ''' Wraps OnLoadDataFile and shows any error in a message box. In that case it returns Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_Renamed
        Return OnLoadDataFile(sFile)
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_Renamed
        ' Returns Nothing unless the path is an existing directory.
        If Directory.Exists(sFile) = False Then Exit Function
        Dim row As DataRow
        Dim tb As New DataTable
        tb.TableName = "AcctData"
        tb.Columns.Add("AcctNum")
        tb.Columns.Add("AcctName")
        tb.Columns.Add("DataBase")
        tb.Columns.Add("File1")
        tb.Columns.Add("File2")
        ' Builds exactly one row. AcctNum is "01", AcctName and DataBase are both the path name
        ' without extension, and File1 and File2 both hold the full path.
        row = tb.NewRow
        row("AcctNum") = "01"
        row("AcctName") = clsComm.xGetFileNameWOExt(sFile)
        row("DataBase") = clsComm.xGetFileNameWOExt(sFile)
        row("File1") = sFile
        row("File2") = sFile
        tb.Rows.Add(row)
        Return tb
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo Err_Renamed
        MyBase.OnLoadYear(0, 0)
        Dim tmpADOConn As Object
        Dim x, num1 As Integer
        Dim rs2 As Object
        Dim str1 As String
        Dim tb As DataTable = Nothing
        Dim beginyear, endyear As Integer

        ' The connection string is built from File1, the selected folder.
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), "", "", "", "", "", "", "", "")
        ''''获取Dbf建表时间段
        tmpADOConn = CreateObject("ADODB.Connection")
        tmpADOConn.ConnectionString = m_sConn
        ' A client-side cursor (3) is needed so that RecordCount and AbsolutePosition work on the
        ' schema recordset. OpenSchema(20) lists tables.
        tmpADOConn.CursorLocation = 3
        tmpADOConn.Open()
        rs2 = tmpADOConn.OpenSchema(20)
        rs2.Filter = "TABLE_TYPE = 'TABLE'"
        dict = New Dictionary(Of String, Object)
        x = 0
        ' Positions are 1-based. For example, tables kjzb2019 and kjzb2020 in that order give
        ' beginyear 2019 and endyear 2020. endyear is the last match in schema order, not
        ' necessarily the largest. If nothing matches, both stay 0.
        For num1 = 1 To rs2.RecordCount
            rs2.AbsolutePosition = num1
            If rs2.Fields("Table_Name").Value Like "kjzb*" Then
                str1 = Trim(Replace(rs2.Fields("Table_Name").Value, "kjzb", ""))
                If IsNumeric(str1) Then
                    x += 1
                    If x = 1 Then
                        beginyear = CInt(str1)
                        endyear = CInt(str1)
                    Else
                        endyear = CInt(str1)
                    End If
                End If
            End If
        Next
        ' With no matching table, Syear becomes "0", and OnLoadPeriod's CurYear <> 0 test then
        ' skips the period load.
        Syear = beginyear
        rs2.Close()
        tmpADOConn.Close()

        MyBase.OnLoadYear(beginyear, endyear)
        Exit Function
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        ' Only objects whose State is 1 (open) are closed, so an error raised before Open does not
        ' cause a second failure here.
        If Not rs2 Is Nothing AndAlso rs2.State = 1 Then rs2.Close()
        If Not tmpADOConn Is Nothing AndAlso tmpADOConn.State = 1 Then tmpADOConn.Close()
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_Renamed
        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer
        Dim sMinMonth As String
        Dim sMaxMonth As String
        Dim strSQL As String
        Dim rsPer As DataTable

        Dim arrPers As New ArrayList
        ' Defaults of 1 to 12 are used when the jzjz table has no rows.
        sMinMonth = 1
        sMaxMonth = 12
        CurYear = CInt(Syear)
        If IsNumeric(CurYear) And CStr(CurYear) <> "" And CurYear <> 0 Then
            ' The query returns jzqj ascending. The first and last rows give the minimum and
            ' maximum periods, and every period in between is added. For example, rows 3, 4 and 7
            ' give periods 3 to 7, which is five entries.
            strSQL = "select jzqj from jzjz" & CurYear
            strSQL = strSQL & " order by 1"
            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.mFormInfo.MyP8Client.CommandText = strSQL
            rsPer = Me.mFormInfo.MyP8Client.GetDataTable
            If rsPer.Rows.Count > 0 Then
                sMinMonth = clsComm.xFormat(rsPer.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
                sMaxMonth = clsComm.xFormat(rsPer.Rows(rsPer.Rows.Count - 1).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            End If

            For i = 0 To sMaxMonth - sMinMonth
                arrPers.Add(sMinMonth + i)
            Next

            MyBase.OnLoadPeriod(arrPers)
        End If
        Exit Function
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Clears the tree, then adds one node per account row. Each node's caption is AcctName and its
    ''' Tag holds the DataRow, which OnLoadTreeItem and OnTranProc read back. The first account is
    ''' then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err_Renamed
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        If sFile <> "" Then
            Dim tb As DataTable
            Dim i As Integer
            tb = OnLoadAcctFile(sFile)
            For i = 0 To tb.Rows.Count - 1
                With TVItems.Nodes.Add(tb.Rows(i).Item(1))
                    .Tag = tb.Rows(i)
                End With
            Next
            TVItems.ExpandAll()
            Me.OnSelectFristAcct(TVItems)
        End If
        Exit Sub
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err_Renamed
        ' Only DataRow tags are handled. OnLoadYear must run before OnLoadPeriod because it sets
        ' Syear and m_sConn.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct.Item(1)
        End If
        Exit Sub
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' If the base input check fails, nothing is exported. Otherwise a single-bar progress is
    ''' shared through mFormInfo.TranPgr and sized from clsProStep.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim objProgress As p8Form.clsProStep
        Dim i As Integer
        Dim bErr As Boolean
        bErr = Not MyBase.OnCheckInput()
        If bErr Then
            Return Nothing
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi
        objProgress = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(objProgress.OnGetSetp, 0)

        ' bErr is reused here to hold each node's checked state. Every checked account sets vAcct,
        ' the company name and the client connection before the base batch runs. The batch
        ' completion call runs after the loop.
        For i = 0 To TVItems.Nodes.Count - 1
            bErr = TVItems.Nodes(i).Checked
            If bErr Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = vAcct.Item(1)
                Me.mFormInfo.MyP8Client.ConnectionString = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), "", "", "", "", "", "", "", "")
                MyBase.OnTranBatch()
            End If
        Next

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Reloads the year, periods, path and export selection from the globals so that the values
    ''' chosen at run time apply to this export.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim ifinished As Boolean = False
        Dim bErr As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ifinished = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1. For example, periods 3 to 5 give 3.
        bErr = Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")
        If bErr Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' The steps run only when financial export is selected. Each step also requires its file
        ' type to be enabled. A failing or stopped step leaves the function returning False, so
        ' OnExportOK is skipped.
        bErr = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)
        If bErr Then
            Dim bCheck As Boolean
            bCheck = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If bCheck AndAlso Not OnTranPeriod() Then Exit Function
            bCheck = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If bCheck AndAlso Not OnTranProjectType() Then Exit Function

            bCheck = CheckExportFile(clsExportTran.eExportFileType.iExportProject)
            If bCheck AndAlso Not OnTranProject() Then Exit Function

            bCheck = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If bCheck AndAlso Not OnTranAccount() Then Exit Function

            bCheck = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If bCheck AndAlso Not OnTranGLBal() Then Exit Function

            bCheck = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If bCheck AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        ifinished = True
        Return ifinished
    End Function
    '导出期间
    Private Function OnTranPeriod() As Boolean
        Dim bErr As Boolean
        bErr = Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client)
        If bErr Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Resets iMaxProjectCount, then writes the project type file through xExportZeroFile rather
    ''' than from a query.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim bErr As Boolean
        iMaxProjectCount = 0
        bErr = Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, pAvi)
        If bErr Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Writes the project file through xExportZeroFile, with no query.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim bErr As Boolean
        bErr = Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, pAvi)
        If bErr Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String
        Dim bErr As Boolean
        ' Rows with kmfx 1 get direction 1 and rows with kmfx 2 get -1. Rows with any other kmfx
        ' value are left out. The third column is the first character of kmdm, and the result is
        ' ordered by kmdm.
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
        sSQL = sSQL & " ORDER BY 1"

        bErr = Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "")
        If bErr Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim qccc, jfsj, dfsj As String
        Dim j, k As Integer
        ' OnIsZZGLBal chooses between per-period rows built from the zzrb columns and a single
        ' opening-balance query.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '账证
            For k = BegPeriod To EndPeriod
                If sSQL <> "" Then
                    sSQL = sSQL & "   union all "
                End If
                sSQL = sSQL & "SELECT a.kmdm "
                sSQL = sSQL & "," & k
                qccc = ""
                dfsj = ""
                jfsj = ""
                For j = 1 To k - 1
                    qccc = qccc & " + " & N2Z("h.rmbjf" & j) & " - " & N2Z("h.rmbdf" & j)
                Next
                jfsj = N2Z("h.rmbjf" & k)
                dfsj = N2Z("h.rmbdf" & k)
                sSQL = sSQL & ",(" & N2Z("h.rmbncjf") & " - " & N2Z("h.rmbncdf") & qccc & ") * (iif(a.kmfx = 1,1,-1))"
                sSQL = sSQL & ",0"
                sSQL = sSQL & "," + jfsj
                sSQL = sSQL & "," + dfsj
                sSQL = sSQL & ",0 "
                sSQL = sSQL & ",0 "
                sSQL = sSQL & " FROM kjkm" & CurYear & " a"
                sSQL = sSQL & " LEFT JOIN "
                sSQL = sSQL & " zzrb" & CurYear & " h"
                sSQL = sSQL & " on a.kmdm=h.kmdm"
                ' ORDER BY is appended only after the last SELECT so that it sorts the whole
                ' union.
                If k = EndPeriod Then
                    sSQL = sSQL & vbCrLf & " Order By 1,2"
                End If
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' The opening balance sums the year-start columns over every zzrb row whose kmdm
            ' starts with the account's kmdm, so a parent account includes its children. The
            ' result is signed by kmfx.
            sSQL = "SELECT a.kmdm"
            If BegPeriod = 1 Then
                sSQL = sSQL & ",(a.jfye - a.dfye) * (iif(b.kmfx = 1,1,-1))"
            Else
                sSQL = sSQL & ",(a.jfye - a.dfye) * (iif(b.kmfx = 1,1,-1)) + (IIF(c.jffs <> 0,c.jffs,0) - IIF(c.dffs <> 0,c.dffs,0)) * (iif(b.kmfx = 1,1,-1))"
            End If
            sSQL = sSQL & ",0"
            sSQL = sSQL & " FROM (SELECT a.kmdm"
            sSQL = sSQL & ",SUM(b.rmbncjf) AS jfye"
            sSQL = sSQL & ",SUM(b.rmbncdf) AS dfye"
            sSQL = sSQL & " FROM kjkm" & CurYear & " a"
            sSQL = sSQL & " LEFT JOIN zzrb" & CurYear & " b ON RTRIM(b.kmdm) LIKE RTRIM(a.kmdm) + '%'"
            sSQL = sSQL & " GROUP BY a.kmdm) a"
            sSQL = sSQL & " LEFT JOIN kjkm" & CurYear & " b ON a.kmdm = b.kmdm"

            ' After period 1, voucher debits minus credits from kjzb for earlier periods are added
            ' with the same prefix rollup. For example, BegPeriod 4 takes pzqj 1 to 3. The IIF
            ' calls make missing sums from the left join contribute 0.
            If BegPeriod <> 1 Then
                sSQL = sSQL & " LEFT JOIN (SELECT a.kmdm"
                sSQL = sSQL & ",SUM(b.jffs) AS jffs"
                sSQL = sSQL & ",SUM(b.dffs) AS dffs"
                sSQL = sSQL & " FROM kjkm" & CurYear & " a"
                sSQL = sSQL & " LEFT JOIN (SELECT kmdm"
                sSQL = sSQL & ",sum(pzjf) AS jffs"
                sSQL = sSQL & ",sum(pzdf) AS dffs"
                sSQL = sSQL & " FROM kjzb" & CurYear & " where val(pzqj) < " & BegPeriod & "  group by kmdm)"
                sSQL = sSQL & " b ON RTRIM(b.kmdm) like RTRIM(a.kmdm) + '%'"
                sSQL = sSQL & " GROUP BY a.kmdm) c ON a.kmdm = c.kmdm"
            End If
            sSQL = sSQL & " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        Dim bErr As Boolean
        sSQL = ""
        ' The first column is left empty. pzrq characters 1-4, 5-6 and 7-8 are joined with hyphens
        ' to form the date. Quantities are fixed at 0.
        sSQL = "SELECT '' "
        sSQL = sSQL & ",LEFT(a.pzrq,4) + '-' + RIGHT(LEFT(a.pzrq,6),2) + '-' + RIGHT(a.pzrq,2)"
        sSQL = sSQL & ",a.pzqj"
        sSQL = sSQL & ",a.pzlx"
        sSQL = sSQL & ",a.pzbh"
        sSQL = sSQL & ",a.pzfj"
        sSQL = sSQL & ",a.kmdm"
        sSQL = sSQL & ",a.pzzy"
        sSQL = sSQL & ",a.pzjf"
        sSQL = sSQL & ",a.pzdf"
        sSQL = sSQL & ",0 AS jfsl"
        sSQL = sSQL & ",0 AS dfsl"
        sSQL = sSQL & ",pzlr"
        sSQL = sSQL & " FROM kjzb" & CurYear & " a"
        sSQL = sSQL & " LEFT JOIN kjkm" & CurYear & " b ON a.kmdm = b.kmdm"
        ' VAL converts the pzqj text before the range test. Rows are ordered by period, then date,
        ' then pzbh.
        sSQL = sSQL & " WHERE VAL(a.pzqj) BETWEEN " & BegPeriod & " AND " & EndPeriod
        sSQL = sSQL & " ORDER BY 3,2,5"

        bErr = Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "")

        If bErr Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Tests whether the file type's numeric value is in the enabled export list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return (mclsExportFileType.mArrExportFileType.Contains(Val(i)))
    End Function
    ''' <summary>
    ''' Wraps a field in the provider's null-default expression. The provider type comes from
    ''' m_DataBaseType, which OnLoadTree sets, and the default value is "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
