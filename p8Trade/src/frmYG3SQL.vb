' Connects to a SQL Server instance, lists the databases found there and the account books in
' each, and writes the data of each checked book to export files. It does this through the base
' form's export class, covering ledger, wage and fixed-asset sections. OnLoadTree builds a
' two-level tree: database nodes are tagged with the database name and book nodes with the book's
' DataRow. Selecting a book fills the year and period lists. OnTranProc walks the checked book
' nodes, and for each one iniTranPar sets mDBName, mCurAcct and m_sConn before calling
' OnTranBatch. OnMyTranProc loads the auxiliary types (vZX) and first-level auxiliary subjects
' (vFZ) before any section query is built, because fn_ObjectCode and several builders loop over
' them, and fn_TBName turns generic table names into per-book names.
Imports CommLib
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports CommLib.clsComm


Public Class frmYG3SQL

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client is the one database client reused by nearly
    ''' every query here, so methods set ConnectionString and CommandText on it just before reading.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' The only entry OnTranTableProc passes on; it starts empty and nothing in this class assigns
    ''' it again.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the selected book from OnLoadAcct: column 0 is the book code, and columns 3 and 4 are
    ''' the flag values that OnLoadYear adds to the export sections.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the base form's values at construction and are
    ''' read again at the start of OnMyTranProc, so an export uses the year and periods current at
    ''' that moment.
    ''' </summary>
    Private CurYear As Integer = Me.iCurYear
    Private BegPeriod As Integer = Me.iBegPeriod
    Private EndPeriod As Integer = Me.iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' List of chosen export sections; OnMyTranProc tests it with Contains to decide which groups
    ''' of files to write.
    ''' </summary>
    Private iExportInfo As ArrayList = Me.mArrExportInfo
    ''' <summary>
    ''' Sum of iMaxZX and iMaxFZ, passed to the account export as the number of per-project columns
    ''' that OnTranAccount appends.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Rebuilt from the form fields against master in OnLoadDB and against the current database
    ''' elsewhere, so its target depends on which method ran last.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Database currently in use; an empty value makes OnLoadAcct, OnLoadYear and iniTranPar return
    ''' early.
    ''' </summary>
    Private mDBName As String = ""
    Private sAcct As String = ""
    ''' <summary>
    ''' Book code that fn_TBName embeds into table names and that the year query uses as its ZTDM
    ''' filter.
    ''' </summary>
    Private mCurAcct As String
    ''' <summary>
    ''' vZX holds one row per auxiliary type (code, name, code rule) and iMaxZX its row count; vFZ
    ''' holds first-level auxiliary subject codes and iMaxFZ its count. All four are filled in
    ''' OnMyTranProc.
    ''' </summary>
    Private vZX As DataTable
    Private vFZ As DataTable
    Private iMaxZX As Integer
    Private iMaxFZ As Integer


    Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub
    ''' <summary>
    ''' Calls the base twice: first with Nothing, then again after mFormInfo is set to database
    ''' collection, SQL Server only, with the financial section as the default export.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list; the parameters table is created but never filled or passed on.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim parameters As New Hashtable()

        Dim lstData As New ArrayList()

        Return lstData

    End Function
    ''' <summary>
    ''' StartPara is split on "|" into server, user, password and database. For example, "S|U|P|D"
    ''' fills the three text boxes, sets mDBName to "D" and returns True. An empty string or an
    ''' empty first field returns False. Fewer than four fields raises on indexing, jumps to L0 and
    ''' also returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim vParams As Array
        OnAutoSearch = False

        If StartPara <> "" Then
            vParams = StartPara.Split("|")
            If vParams(0) = "" Then Exit Function
            cobServer.Text = vParams(0)
            txtUID.Text = vParams(1)
            txtPWD.Text = vParams(2)
            mDBName = vParams(3)

            OnAutoSearch = True
            Exit Function

        End If
L0:
    End Function
    ''' <summary>
    ''' Ignores the incoming dbname list and gives the base a single-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim cList As ArrayList = New ArrayList
        cList.Add(m_sFile)

        MyBase.OnTranTableProc(cList, v)

    End Sub
    ''' <summary>
    ''' Input is validated before anything else. A one-bar progress object is attached to mFormInfo
    ''' so the base and the export class can report through it, and its step count comes from
    ''' clsProStep. GetNode then exports every checked book before OnTranBatchOK runs.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.tranPgr = pAvi

        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        Call Me.GetNode(Me.TVItems)

        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' For each database found, mDBName is set before OnLoadAcct runs, because OnLoadAcct builds
    ''' its connection from that field. Book nodes show column 2 ("code|name") and keep the whole
    ''' row in Tag, which OnLoadTreeItem and GetNode use to tell book nodes from database nodes. Any
    ''' error is reported in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim vF As DataTable
        On Error GoTo L0
        TVItems.Nodes.Clear()
        Dim vDB As DataTable = OnLoadDB()
        ' An empty server setting or a failed lookup yields an empty table, leaving the tree
        ' cleared.
        If vDB.Rows.Count = 0 Then Exit Sub
        For i As Integer = 0 To vDB.Rows.Count - 1
            Dim vRoot As TreeNode = TVItems.Nodes.Add(vDB.Rows(i).Item(0))
            vRoot.Tag = vDB.Rows(i).Item(0)
            mDBName = vDB.Rows(i).Item(0)
            vF = OnLoadAcct()
            If IsNothing(vF) = False AndAlso vF.Rows.Count <> 0 Then
                vF.TableName = "AcctData"
                For j As Integer = 0 To vF.Rows.Count - 1
                    Dim vRoot1 As TreeNode = vRoot.Nodes.Add(vF.Rows(j).Item(2))
                    vRoot1.Tag = vF.Rows(j)
                Next
                vRoot.Expand()
            End If
        Next
        Me.iCompanyLevel = 1
        ' After the tree is filled, the base form is asked to select the first book.
        Call Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Only nodes whose Tag is a DataRow, that is book nodes, react; database nodes carry a String
    ''' tag and are skipped. The company name is the text after "|", so "001|Head Office" gives
    ''' "Head Office". Year and period lists are then reloaded for the chosen book.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = e.Parent.Tag.ToString
            mCurAcct = vAcct(0).ToString
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Connects to master, either by server name or by IP, instance and port depending on
    ''' bolConWithServer. It asks DBExpand.xSQL_FindDB for databases, passing the table name
    ''' TFAcctBookParam and 0, and uses the first element of the returned list as the result table.
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        On Error GoTo L0
        Dim sSQL As String = ""
        Dim sName As String = ""
        Dim orgAgrs As New ArrayList

        Dim rslt As New DataTable
        Dim strDBArr As New ArrayList
        ' The function result is set to this empty table up front, so if an error jumps to L0 the
        ' caller still receives an empty table rather than Nothing.
        OnLoadDB = rslt
        ' With neither a server name nor an IP entered, no connection is attempted.
        If cobServer.Text = "" And txtIP.Text = "" Then Exit Function

        If Me.bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        strDBArr = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "TFAcctBookParam", 0)
        rslt = strDBArr(0)
        If rslt.Rows.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        Return rslt
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Returns one row per book: code, name, "code|name" display text, and two flag columns that
    ''' are 4 or 3 when the book has a matching row in the asset or pay book table, and 0 otherwise.
    ''' The left joins keep books without such rows. The result is Nothing when mDBName is empty, on
    ''' error, or when no books exist; the last case also shows a message.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sSQL As String = ""
        Dim dtAcct As DataTable = Nothing
        OnLoadAcct = dtAcct
        If mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        sSQL = "select z.ZTDM"
        sSQL = sSQL & ",z.ZTMC"
        sSQL = sSQL & ", z.ZTDM+'|'+z.ZTMC "
        ' These two flag values are later copied into mFormInfo.IntArrExportInfo by OnLoadYear, so
        ' they must match the export section codes the base form expects.
        sSQL = sSQL & ", case when a.FAccBookID is null then 0 else " & 4 & " end"
        sSQL = sSQL & ", case when p.FAccBookID is null then 0 else " & 3 & " end"
        sSQL = sSQL & " from TFAccountBook z"
        sSQL = sSQL & " left join TAAssetAccountBook a on z.ZTDM=a.FAccBookID"
        sSQL = sSQL & " left join TPPayAccountBook p on z.ZTDM=p.FAccBookID"
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtAcct = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtAcct) = False AndAlso dtAcct.Rows.Count <> 0 Then
            Return dtAcct
        Else
            ModPub.MsgBox("该数据库帐套信息已经丢失!", MsgBoxStyle.Critical, "")
        End If

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Recursive walk: a checked leaf whose Tag is a DataRow is exported through iniTranPar, and
    ''' every other node is searched for children. The True value is set only at the level where a
    ''' book was found and is not passed up from the recursive calls.
    ''' </summary>
    Private Function GetNode(e As Object) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                Call GetNode(n)
            End If
        Next
    End Function
    ''' <summary>
    ''' The database name is taken from the parent node's Text, which OnLoadTree sets equal to its
    ''' Tag. mCurAcct and m_sConn must be set before OnTranBatch, because fn_TBName and every export
    ''' query read them.
    ''' </summary>
    Private Function iniTranPar(e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = e.Parent.Text
        If mDBName = "" Then Exit Function
        mCurAcct = CommLib.clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.OnTranBatch()
    End Function
    ''' <summary>
    ''' The export section list becomes the financial section plus the book's two flag columns, so a
    ''' book with both asset and pay rows gives {Fin, 4, 3} and one with neither gives {Fin, 0, 0}.
    ''' The year range comes from the book's parameter table, and the base is cleared first with 0,
    ''' 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        Dim vData As Object
        Dim sSQL As String
        Dim sValue As String
        Dim arrData As Array

        Call MyBase.OnLoadYear(0, 0)
        OnLoadYear = False
        If mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iInteger), CommLib.clsComm.xFormat(vAcct(4), CommLib.clsComm.iDataFormat.iInteger)}
        Call initChkExportInfo(mFormInfo.IntArrExportInfo)

        ' CSZ under CSJC 'ZTND' at FYear 0 is read as a comma-separated year list, and its first
        ' and last items become the range; "2015,2016,2017" yields 2015 to 2017. A missing or zero
        ' value falls back to 20 years back and 5 ahead of today. A non-numeric item raises, and
        ' the error goes to L0 with the range left at 0, 0.
        sSQL = "select CSZ from TFAcctBookParam "
        sSQL = sSQL & " where ZTDM = '" & mCurAcct & "'"
        sSQL = sSQL & " and FYear=0"
        sSQL = sSQL & " and CSJC='ZTND'"
        mFormInfo.MyP8Client.CommandText = sSQL
        sValue = mFormInfo.MyP8Client.GetValue
        If sValue <> "" Then
            iMinYear = Split(sValue, ",")(0)
            iMaxYear = Split(sValue, ",")(UBound(Split(sValue, ",")))
        End If
        If iMinYear = 0 Then iMinYear = Year(Today) - 20
        If iMaxYear = 0 Then iMaxYear = Year(Today) + 5

        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' The period list is always the twelve months "01" to "12", formatted with two digits; nothing
    ''' is read from the database.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0

        Call MyBase.OnLoadPeriod(Nothing)
        OnLoadPeriod = False

        Dim iCount As Integer
        Dim vEmpty As Object

        Dim totalmonth As New ArrayList
        For iCount = 0 To 11
            totalmonth.Add(Format(iCount + 1, "00"))
        Next
        Call MyBase.OnLoadPeriod(totalmonth)

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Writes the period file as twelve monthly periods for CurYear. Like every OnTran* section
    ''' below, it returns False on export failure or when the user has stopped the progress, and
    ''' otherwise advances the progress by one step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim iStart, iEnd As Long
        Dim sSQL As String
        Dim vData As Object


        OnTranPeriod = False

        If Not Me.mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.pAvi, Me.mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Project types are the first-level auxiliary subjects (KMJS = 1) followed by the auxiliary
    ''' types. The numeric type code is converted to varchar so both halves of the union have the
    ''' same column type and sort together by code.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType = False

        sSQL = "select KMDM"
        sSQL = sSQL & ",KMJC"
        sSQL = sSQL & " from " & fn_TBName("TF_AddSubject")
        sSQL = sSQL & " where KMJS = 1"
        sSQL = sSQL & " union all"
        sSQL = sSQL & " select convert(varchar(30),ZXHSLXBM)"
        sSQL = sSQL & ",ZXHSMC"
        sSQL = sSQL & " from " & fn_TBName("TF_ZXHSType")
        sSQL = sSQL & " order by 1"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, 1) Then
            Exit Function
        End If

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Projects come first from auxiliary subjects below level 1. Each row has its first-level
    ''' ancestor (the KMJS = 1 code that prefixes it), code, name, nearest parent, level minus one,
    ''' and a leaf flag. The parent is the largest other code that prefixes it: for "010203" with
    ''' "01" and "0102" present, max gives "0102".
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        OnTranProject = False


        sSQL = " select (select KMDM "
        sSQL = sSQL & " from " & fn_TBName("TF_AddSubject")
        sSQL = sSQL & " where KMJS = 1"
        sSQL = sSQL & " and a.KMDM like KMDM+'%')"
        sSQL = sSQL & ",a.KMDM"
        sSQL = sSQL & ",a.KMJC"
        sSQL = sSQL & ",(select max(KMDM) "
        sSQL = sSQL & " from " & fn_TBName("TF_AddSubject")
        sSQL = sSQL & " where a.KMDM like KMDM+'%'"
        '------------------明细科目可以查辅助项目--------------------
        sSQL = sSQL & " and KMDM <>a.KMDM)"
        sSQL = sSQL & " ,KMJS-1"
        ' Leaf flag: 1 when the only code starting with this code is itself, otherwise 0.
        sSQL = sSQL & ",(select case when count(*) >1 then 0 else 1 end "
        sSQL = sSQL & " from " & fn_TBName("TF_AddSubject")
        sSQL = sSQL & " where KMDM like a.KMDM+'%')"
        sSQL = sSQL & " from " & fn_TBName("TF_AddSubject a")
        sSQL = sSQL & " where KMJS > 1"
        ' Each auxiliary type then adds its objects from the per-type table TF_ZXHSObject_<code>
        ' as level-1 leaf rows under that type code, with an empty parent.
        For i As Integer = 0 To iMaxZX - 1
            sSQL = sSQL & vbCrLf & " union all " & vbCrLf
            sSQL = sSQL & " select '" & vZX.Rows(i)(0) & "'"
            sSQL = sSQL & " ,o.ObjectCode"
            sSQL = sSQL & " ,o.ObjectName"
            sSQL = sSQL & " ,''"
            sSQL = sSQL & " ,1"
            sSQL = sSQL & " ,1"
            sSQL = sSQL & " from " & fn_TBName("TF_ZXHSObject_" & vZX.Rows(i)(0) & " o")

        Next
        sSQL = sSQL & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Account rows carry code, name, category and a +1/-1 direction, then a count of auxiliary
    ''' links. The links are rows in the two link tables whose kmdm equals the subject or is a
    ''' prefix of it, so links set on a parent also count for its children.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False

        sSQL = "SELECT KMDM"
        sSQL = sSQL & ",KMJC"
        sSQL = sSQL & ",KMFL"


        ' If fn_Check finds a JDFX column in the type-link table, a subject gets +1 when its own
        ' JDFX equals that table's smallest JDFX. Otherwise the first digit decides: codes
        ' starting with 1 or 4 get +1 and all others -1.
        If fn_Check(fn_TBName("TF_ZXHSKMDY"), "JDFX") Then
            sSQL = sSQL & ",case when JDFX=(Select Min(JDFX) from " & fn_TBName("TF_ZXHSKMDY") & ") then 1 else -1 end"
        Else
            sSQL = sSQL & ",(case when left(KMDM,1) = '1' or left(KMDM,1) = '4' then 1 else -1 end) as JDFX"
        End If
        sSQL = sSQL & ", (select count(*) "
        sSQL = sSQL & " from " & fn_TBName("TF_ADDSubGX")
        sSQL = sSQL & " where (kmdm = a.kmdm or a.kmdm like kmdm+'%')"
        sSQL = sSQL & ") + (select count(*) "
        sSQL = sSQL & " from " & fn_TBName("TF_ZXHSKMDY")
        sSQL = sSQL & " where (kmdm = a.kmdm or a.kmdm like kmdm+'%')"
        sSQL = sSQL & ")"

        ' One column per first-level auxiliary subject and then one per auxiliary type, each
        ' holding the matching code or NULL. With 2 subjects and 3 types that makes 5 extra
        ' columns, which is why iMaxProjectCount is passed to the export.
        For i As Integer = 0 To iMaxFZ - 1
            sSQL = sSQL & ",(select max(FZKM) "
            sSQL = sSQL & " from " & fn_TBName("TF_ADDSubGX")
            sSQL = sSQL & " where (kmdm = a.kmdm or a.kmdm like rtrim(kmdm)+'%')"
            sSQL = sSQL & " and FZKM = '" & vFZ.Rows(i)(0) & "'"
            sSQL = sSQL & " )"
        Next

        For i As Integer = 0 To iMaxZX - 1
            sSQL = sSQL & ",(select max(convert(varchar(30), ZXHSLXBM)) "
            sSQL = sSQL & " from " & fn_TBName("TF_ZXHSKMDY")
            sSQL = sSQL & " where (kmdm = a.kmdm or a.kmdm like kmdm+'%')"
            sSQL = sSQL & " and ZXHSLXBM = " & vZX.Rows(i)(0)
            sSQL = sSQL & " )"
        Next
        sSQL = sSQL & " from " & fn_TBName("TF_Subject a")
        sSQL = sSQL & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' The base form's OnIsZZGLBal choice selects the shape. One branch writes monthly rows for
    ''' BegPeriod to EndPeriod with opening balance, quantity, and the debit and credit columns. The
    ''' other writes only BegPeriod opening balances, split by subject, auxiliary subject and
    ''' auxiliary objects.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "SELECT a.KMDM"
            sSQL = sSQL & ",b.FMonth"
            ' The sign flips when JDFX is 1 and stays as stored for 0 or any other value; an
            ' opening balance of 500 with JDFX 1 is exported as -500. isnull turns a missing value
            ' into 0 before the sign is applied.
            sSQL = sSQL & ",isnull(b.QCYE,0) * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
            sSQL = sSQL & ",isnull(s.QCSL,0) * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
            sSQL = sSQL & ",isnull(b.JFE,0)"
            sSQL = sSQL & ",isnull(b.DFE,0)"
            sSQL = sSQL & ",isnull(s.JFWBE,0)"
            sSQL = sSQL & ",isnull(s.DFWBE,0)"

            sSQL = sSQL & " from " & fn_TBName("TF_Subject a")
            sSQL = sSQL & " inner join " & fn_TBName("TF_SubBWYJE b") & " on a.KMDM=b.KMDM and b.FMonth between " & BegPeriod & " and " & EndPeriod
            sSQL = sSQL & " left  join " & fn_TBName("TF_SubWBYJE s") & " on a.KMDM=s.KMDM and s.FMonth =b.FMonth"
            sSQL = sSQL & " order by 1,2"


            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' The three union parts must have the same seven columns: the code, four project
            ' slots, balance and quantity. The first part fills all four slots with NULL, the
            ' second puts FZDCKM in slot one, and the third puts three object codes in slots two
            ' to four.
            sSQL = "SELECT a.KMDM"
            For i As Integer = 1 To 4
                sSQL = sSQL & ",NULL"
            Next
            ' Only the subject-level part chooses between JDFX and the first-digit rule; the two
            ' parts below always use a.JDFX.
            If fn_Check(fn_TBName("TF_ZXHSKMDY"), "JDFX") Then
                sSQL = sSQL & ",b.QCYE * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
                sSQL = sSQL & ",s.QCSL * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
            Else
                sSQL = sSQL & ",b.QCYE * (case when left(a.KMDM,1) = '1' or left(a.KMDM,1) = '4' then 1 else -1 end) "
                sSQL = sSQL & ",s.QCSL * (case when left(a.KMDM,1) = '1' or left(a.KMDM,1) = '4' then 1 else -1 end) "
            End If


            sSQL = sSQL & " from " & fn_TBName("TF_Subject a")
            sSQL = sSQL & " inner join " & fn_TBName("TF_SubBWYJE b") & " on a.KMDM=b.KMDM and b.FMonth = " & BegPeriod
            sSQL = sSQL & " left  join " & fn_TBName("TF_SubWBYJE s") & " on a.KMDM=s.KMDM and s.FMonth = " & BegPeriod
            sSQL = sSQL & vbCrLf & " union all " & vbCrLf
            sSQL = sSQL & " SELECT a.KMDM"
            sSQL = sSQL & ",b.FZDCKM"
            For i As Integer = 1 To 3 '项目
                sSQL = sSQL & ",NULL"
            Next

            sSQL = sSQL & ",b.QCYE * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
            sSQL = sSQL & ",s.QCSL * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
            sSQL = sSQL & " from " & fn_TBName("TF_Subject a")
            sSQL = sSQL & " inner join " & fn_TBName("TF_AddSubDYBWYJE b") & " on a.KMDM=b.KMDM and b.FMonth = " & BegPeriod
            sSQL = sSQL & " left  join " & fn_TBName("TF_AddSubDYWBYJE s") & " on a.KMDM=s.KMDM and s.FMonth = " & BegPeriod
            ' This appended condition is part of the left join on s, so foreign rows match on the
            ' auxiliary subject as well as the code and month.
            sSQL = sSQL & " and b.FZDCKM=s.FZDCKM "

            sSQL = sSQL & vbCrLf & " union all " & vbCrLf
            sSQL = sSQL & " SELECT a.KMDM"
            sSQL = sSQL & ",NULL"
            For i As Integer = 1 To 3 '项目
                sSQL = sSQL & "," & fn_ObjectCode("b.ObjectID" & i, "b.ZXHSLXBM" & i, iMaxZX, vZX)
            Next

            sSQL = sSQL & ",b.QCYE * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"
            sSQL = sSQL & ",s.QCSLYE * (case when a.JDFX=0 then 1 when a.JDFX=1 then -1 else 1 end)"

            sSQL = sSQL & " from " & fn_TBName("TF_Subject a")
            sSQL = sSQL & " inner join " & fn_TBName("TF_ZXHSBWGather b") & " on a.KMDM=b.KMDM and b.FMonth = " & BegPeriod
            sSQL = sSQL & " left  join " & fn_TBName("TF_ZXHSWBGather s") & " on a.KMDM=s.KMDM and s.FMonth = " & BegPeriod
            sSQL = sSQL & " and b.ZXHSLXBM1=s.ZXHSLXBM1"
            sSQL = sSQL & " and b.ZXHSLXBM2=s.ZXHSLXBM2"
            sSQL = sSQL & " and b.ZXHSLXBM3=s.ZXHSLXBM3"
            sSQL = sSQL & " and b.ObjectID1=s.ObjectID1"
            sSQL = sSQL & " and b.ObjectID2=s.ObjectID2"
            sSQL = sSQL & " and b.ObjectID3=s.ObjectID3"

            ' The loop extends the sort to columns 1 to 5, the code followed by the four project
            ' slots.
            sSQL = sSQL & " order by 1"
            For i As Integer = 1 To 4 '项目
                sSQL = sSQL & "," & CStr(i + 1)
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 4) Then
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

        sSQL = "SELECT NULL"

        sSQL = sSQL & ",p.PZRQ"
        sSQL = sSQL & ",p.PZRQY"
        sSQL = sSQL & ",(select PZHead from " & fn_TBName("TF_VoucherKind") & " where PZLXDM= p.PZLXDM)"
        sSQL = sSQL & ",p.PZBH"
        sSQL = sSQL & ",p.FJZS"
        sSQL = sSQL & ",v.KMDM"
        sSQL = sSQL & ",f.FZKM"
        For i As Integer = 1 To 3
            sSQL = sSQL & "," & fn_ObjectCode("z.FLDXID" & i, "z.FLLXID" & i, iMaxZX, vZX)
        Next
        sSQL = sSQL & ", v.FLZY"
        sSQL = sSQL & ",case when v.JDFX=0 then"
        sSQL = sSQL & " isnull(isnull(f.FLJE,z.FLJE),v.FLJE)"
        sSQL = sSQL & " else 0 end"
        sSQL = sSQL & ",case when v.JDFX=1 then"
        sSQL = sSQL & " isnull(isnull(f.FLJE,z.FLJE),v.FLJE)"
        sSQL = sSQL & " else 0 end"
        sSQL = sSQL & ",case when v.JDFX=0 then"
        sSQL = sSQL & " isnull(isnull(f.FLSL,z.FLSL),v.FLSL)"
        sSQL = sSQL & " else 0 end"
        sSQL = sSQL & ",case when v.JDFX=1 then"
        sSQL = sSQL & " isnull(isnull(f.FLSL,z.FLSL),v.FLSL)"
        sSQL = sSQL & " else 0 end"
        ' TUsers does not start with TA, TP or TF, so fn_TBName would not rename it; the name is
        ' used as written.
        sSQL = sSQL & ",(select FDisplayName from TUsers where FUserID = convert(int,p.PZCJYHID))"
        sSQL = sSQL & " From " & fn_TBName("TF_Voucher p")
        sSQL = sSQL & " left join " & fn_TBName("TF_VoucherNote v") & " on p.PZDM=v.PZDM"
        sSQL = sSQL & " left join " & fn_TBName("TF_VoucherAss f") & " on v.PZFLDM=f.PZFLDM and f.FZKM not like 'F001%' "
        sSQL = sSQL & " left join " & fn_TBName("TF_VoucherSpec z") & " on v.PZFLDM=z.PZFLDM"
        sSQL = sSQL & " Where p.PZRQN = " & CurYear
        sSQL = sSQL & "  and p.PZRQY Between " & BegPeriod & " and " & EndPeriod
        ' The left joins keep vouchers with no lines, and this filter drops any row without a
        ' subject code.
        sSQL = sSQL & " and isnull(v.KMDM,'') <> '' "
        sSQL = sSQL & " order by p.PZRQN,p.PZRQY,p.PZLXDM,p.PZBH,v.FOrder,z.ZXFLDM"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, 4) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Wage items that are not fixed, not enumerations and are aggregated are read first. Each one
    ''' adds a select that returns one row per completed pay record in the year and period range,
    ''' with the item's field name as a literal and its value from the column of that name. Two
    ''' items therefore give two rows per employee and month. With no items, an empty SQL string is
    ''' passed to the export.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim sSQL As String = ""
        Dim ipos As Integer, iEOF As Integer

        sSQL = "select FItemField"
        sSQL = sSQL & ",FItemName "
        sSQL = sSQL & " from " & Me.fn_TBName("TPItems")
        sSQL = sSQL & " where FIsFixItem =0"
        sSQL = sSQL & " and FIsEnum=0"
        sSQL = sSQL & " and FIsAggregate =1"
        sSQL = sSQL & " order by FOrder"
        Me.mFormInfo.MyP8Client.CommandText = sSQL

        Dim iTemp As DataTable = Me.mFormInfo.MyP8Client.GetDataTable
        iEOF = iTemp.Rows.Count

        OnTranWage = False
        sSQL = ""
        If iEOF > 0 Then
            For ipos = 0 To iEOF - 1
                If ipos <> 0 Then
                    sSQL = sSQL & vbCrLf & " union all " & vbCrLf
                End If
                sSQL = sSQL & " select r.FPayMonth"
                sSQL = sSQL & ",d.FEmpCode"
                sSQL = sSQL & ",d.FEmpName"
                sSQL = sSQL & ",d.FPostName"
                sSQL = sSQL & ",r.FTaxSchemeID"
                sSQL = sSQL & ",'" & iTemp.Rows(ipos).Item(0) & "'"
                sSQL = sSQL & ",d." & iTemp.Rows(ipos).Item(0)
                sSQL = sSQL & " from " & fn_TBName("TPPayRecords r")
                sSQL = sSQL & " inner join " & fn_TBName("TPPayData d") & " on r.FRecID = d.FRecID"
                sSQL = sSQL & " where r.FPayMonth between " & BegPeriod & " and " & EndPeriod
                sSQL = sSQL & " and r.FPayYear = " & CurYear
                sSQL = sSQL & " and r.FIsComplete = 1"
            Next
            sSQL = sSQL & " order by 1,2,3,4,5,6"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranWage = True
    End Function
    ''' <summary>
    ''' Asset categories carry code, name, parent code, level and leaf flag. The level counts the
    ''' categories whose code is a prefix of this one, itself included, so "0102" under "01" is
    ''' level 2. Rows with FTypeID of 0 or less are excluded from the result and from the level
    ''' count.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Cate = False

        sSQL = "select t.FTypeCode"
        sSQL = sSQL & ",t.FTypeName"
        sSQL = sSQL & ",(select FTypeCode from " & fn_TBName("TAAssetType") & " where FTypeID = t.FParentTypeID)"
        sSQL = sSQL & ",(select count(*) "
        sSQL = sSQL & " from " & fn_TBName("TAAssetType")
        sSQL = sSQL & " where FTypeID >0"
        sSQL = sSQL & " and t.FTypeCode like FTypeCode+'%')"
        sSQL = sSQL & ",(select case when count(*) >1 then 0 else 1 end "
        sSQL = sSQL & " from " & fn_TBName("TAAssetType")
        sSQL = sSQL & " where FTypeCode like t.FTypeCode+'%')"
        sSQL = sSQL & " from " & fn_TBName("TAAssetType t")
        sSQL = sSQL & " where FTypeID >0"
        sSQL = sSQL & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranFA_Cate = True
    End Function
    ''' <summary>
    ''' One row per asset card. The card code is sent twice to fill two output columns. The
    ''' depreciation start is built as the first day of FBeginDeprYear/FBeginDeprMonth, and the
    ''' planned life is given in months, so 10 years becomes 120.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Card = False

        sSQL = "select (select FTypeCode from " & fn_TBName("TAAssetType") & " where FTypeID = c.FTypeID)"
        sSQL = sSQL & ",c.FCardCode"
        sSQL = sSQL & ",c.FCardCode"
        sSQL = sSQL & ",c.FCardName"
        sSQL = sSQL & ",c.FSpecs"
        sSQL = sSQL & ",c.FUnit"
        sSQL = sSQL & ",c.FAmount"
        sSQL = sSQL & ",convert(datetime,convert(varchar(4),c.FBeginDeprYear)+'-'+convert(varchar(2),c.FBeginDeprMonth)+'-01')"
        sSQL = sSQL & ",(select FDeprMethodName from " & fn_TBName("TADeprMethods") & " where FDeprMethod =c.FDeprMethod)"
        sSQL = sSQL & ",c.FPlanUseYear*12"
        sSQL = sSQL & ",c.FAssetValue"
        sSQL = sSQL & ",c.FAddupDepr"
        sSQL = sSQL & ",c.FSpareValueRate"
        sSQL = sSQL & " from " & fn_TBName("TAAssetCard c")
        sSQL = sSQL & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranFA_Card = True
    End Function
    ''' <summary>
    ''' Monthly depreciation for CurYear within the chosen periods. It carries a first-of-month
    ''' date, the card code looked up by FCardID, the monthly rate as the annual rate over 12 (6
    ''' becomes 0.5), and two empty trailing columns.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Depreciation = False

        sSQL = "select d.FMonth"
        sSQL = sSQL & ",convert(datetime,'" & CurYear & "-'+convert(varchar(2),d.FMonth)+'-01')"
        sSQL = sSQL & ",(select FCardCode from " & fn_TBName("TAAssetCard") & " where FCardID = d.FCardID)"
        sSQL = sSQL & ",d.FAssetValue"
        sSQL = sSQL & ",d.FYearDeprRate / 12"
        sSQL = sSQL & ",d.FMonthTotalDepr"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",''"
        sSQL = sSQL & " from " & fn_TBName("TAAssetDepr d")
        sSQL = sSQL & " where d.FYear = " & CurYear
        sSQL = sSQL & " and d.FMonth between " & BegPeriod & " and " & EndPeriod
        sSQL = sSQL & " order by 1,3"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sSQL, pAvi, False, 1) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranFA_Depreciation = True
    End Function
    ''' <summary>
    ''' Runs one book's export. It refreshes year, periods, output path and sections, loads vZX and
    ''' vFZ, writes the define file, then runs the selected sections in a fixed order. Any runtime
    ''' error is written to the log in the export path and the function returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim sSQL As String = ""

        On Error GoTo L0

        OnMyTranProc = False
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        Me.sExportPath = Me.sTmpExportPath
        iExportInfo = Me.mArrExportInfo


        sSQL = "select ZXHSLXBM"
        sSQL = sSQL & ",ZXHSMC"
        sSQL = sSQL & ",ZXHSBMGZ"
        sSQL = sSQL & " from " & fn_TBName("TF_ZXHSType")
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        ' The connection is set after the command text; both must be in place before GetDataTable,
        ' and m_sConn here is the book's database set by iniTranPar.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        vZX = mFormInfo.MyP8Client.GetDataTable
        iMaxZX = vZX.Rows.Count


        sSQL = "select KMDM"
        sSQL = sSQL & " from " & fn_TBName("TF_AddSubject")
        sSQL = sSQL & " where KMJS=1"
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        vFZ = mFormInfo.MyP8Client.GetDataTable
        iMaxFZ = vFZ.Rows.Count

        iMaxProjectCount = iMaxZX + iMaxFZ


        pAvi.xSetTipText("正在创建主文件...")
        ' The define file receives the period count EndPeriod - BegPeriod + 1, so periods 3 to 5
        ' give 3.
        If Not (mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod)) Then Exit Function
        pAvi.xAddStep()

        ' A failed or stopped export stops the files after it, and the function returns False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) AndAlso Not OnTranWage() Then Exit Function
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) AndAlso Not OnTranFA_Cate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) AndAlso Not OnTranFA_Card() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) AndAlso Not OnTranFA_Depreciation() Then Exit Function
        End If

        ' Called only after every selected section has succeeded.
        mExportClass.OnExportOK()

        OnMyTranProc = True

        Exit Function
L0:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
    End Function
    ''' <summary>
    ''' True when the file type is among those chosen for output; Val turns the enum into a number
    ''' for the Contains comparison.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Character substitution from the 11th character on: the first ten characters are dropped, and
    ''' each later character found in desT is replaced by the character at the same position in
    ''' srcT. Other characters are copied unchanged. Input of ten characters or fewer yields "", and
    ''' an error returns what was built so far.
    ''' </summary>
    Private Function fn_Decode(ByVal s As String) As String
        On Error GoTo L0
        Dim iA, iB As Long
        Dim srcT As String
        Dim desT As String

        srcT = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
        desT = "JUsO1QTpZuLc5lb2EXkhBYyWtN9RSK3xaGHIPAqfCr67M4znvVFwo08jidDegm"
        fn_Decode = ""

        For iA = 11 To Len(s)
            iB = InStr(1, desT, Mid(s, iA, 1), vbBinaryCompare)
            If iB Then
                fn_Decode = fn_Decode & Mid(srcT, iB, 1)
            Else
                fn_Decode = fn_Decode & Mid(s, iA, 1)
            End If
        Next iA

L0:
    End Function
    ''' <summary>
    ''' Highest voucher month PZRQY for the given book and year across the three voucher tables. If
    ''' the result is 0 or less, or the query raises, 12 is returned instead; a last voucher in
    ''' month 7 returns 7.
    ''' </summary>
    Private Function OnGetEndPeriod(ByVal iAcctNo As Long, ByVal CurYear As Long) As Long
        On Error GoTo L0
        Dim iMaxPeriod As Long
        Dim sSQL As String


        iMaxPeriod = 0
        sSQL = "Select max(PZRQY) "
        sSQL = sSQL & " From (Select * from z_tablqpz"
        sSQL = sSQL & " union all Select * from z_tabdqpz"
        sSQL = sSQL & " union all Select * from z_tabxqpz) p"
        sSQL = sSQL & " Where SSZT=" & iAcctNo & " and PZRQN = " & CurYear

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        iMaxPeriod = clsComm.xFormat(mFormInfo.MyP8Client.GetValue, clsComm.iDataFormat.iInteger)

        If iMaxPeriod < 1 Then
            OnGetEndPeriod = 12
        Else
            OnGetEndPeriod = iMaxPeriod
        End If
        Exit Function
L0:
        OnGetEndPeriod = 12
    End Function
    ''' <summary>
    ''' Uses its own client built with m_DataBaseType instead of the shared one, and returns the
    ''' first value as a string. An empty result or an error returns "".
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L0
        Dim sTemp As String
        Dim pClient As New CommLib.P8Client(m_DataBaseType)

        GetSQLValues = ""
        pClient.ConnectionString = sConn
        pClient.CommandText = sSQL

        sTemp = clsComm.xFormat(pClient.GetValue.ToString, clsComm.iDataFormat.iString, , 0)

        If sTemp <> "" Then
            GetSQLValues = sTemp
            Exit Function
        End If


L0:
    End Function
    ''' <summary>
    ''' When iYear equals the book's column 5, it returns a FROM clause on the plain table filtered
    ''' by SSZT. Otherwise "LN" is inserted after the fifth character and a filter on the sND year
    ''' column is added; "z_tablqpz" becomes "z_tabLNlqpz". A non-empty alias is placed after the
    ''' table and prefixed to the filter columns.
    ''' </summary>
    Private Function fn_SQLFrom(ByVal sTB As String, ByVal iYear As Long, Optional ByVal sAlias As String = "", Optional ByVal sND As String = "KJND") As String
        If iYear = CommLib.clsComm.xFormat(vAcct(5), clsComm.iDataFormat.iInteger) Then
            fn_SQLFrom = " from " & sTB & IIf(sAlias = "", "", " " & sAlias)
            fn_SQLFrom = fn_SQLFrom & " where " & IIf(sAlias = "", "", sAlias & ".") & "SSZT = " & mCurAcct
        Else
            sTB = Microsoft.VisualBasic.Left(sTB, 5) & "LN" & Microsoft.VisualBasic.Right(sTB, Len(sTB) - 5)
            fn_SQLFrom = " from " & sTB & IIf(sAlias = "", "", " " & sAlias)
            fn_SQLFrom = fn_SQLFrom & " where " & IIf(sAlias = "", "", sAlias & ".") & "SSZT = " & mCurAcct
            fn_SQLFrom = fn_SQLFrom & " and " & IIf(sAlias = "", "", sAlias & ".") & sND & "=" & iYear
        End If

    End Function

    ''' <summary>
    ''' Builds a SQL CASE that looks up the object code in the object table of whichever type the
    ''' type column holds. Each missing object becomes the fixed text literal, and a type not in the
    ''' list gives NULL. The leading "when 1=2" branch is never true; it lets every type be appended
    ''' as a uniform "when" clause, and the CASE stays valid when iCount is 0.
    ''' </summary>
    Private Function fn_ObjectCode(ByVal sObjectID As String, ByVal sTypeID As String, ByVal iCount As Long, ByVal vProj As Object) As String
        Dim i As Long
        fn_ObjectCode = " case when 1=2 then ''"
        For i = 0 To iCount - 1
            fn_ObjectCode = fn_ObjectCode & " when " & sTypeID & " = "
            fn_ObjectCode = fn_ObjectCode & vProj.rows(i).item(0)
            fn_ObjectCode = fn_ObjectCode & " then isnull((select max(ObjectCode)"
            fn_ObjectCode = fn_ObjectCode & " from " & fn_TBName("TF_ZXHSObject_" & vProj.rows(i).item(0))
            fn_ObjectCode = fn_ObjectCode & " where ObjectID = " & sObjectID
            fn_ObjectCode = fn_ObjectCode & " ),'无代码')"
        Next
        fn_ObjectCode = fn_ObjectCode & " else NULL end"
    End Function
    ''' <summary>
    ''' Adds the book code to table names, and for TF names the base year as well. With code 001 and
    ''' year 2023, "TAAssetType" becomes "TAAcc001AssetType" and "TF_Subject a" becomes
    ''' "TF0012023_Subject a"; any alias passes through because Mid keeps the rest. The prefix test
    ''' ignores case, and other names are returned unchanged.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String) As String

        Select Case UCase(Microsoft.VisualBasic.Left(sTableName, 2))
            Case "TA", "TP"
                Return Microsoft.VisualBasic.Left(sTableName, 2) & "Acc" & mCurAcct & Mid(sTableName, 3)
            Case "TF"
                Return Microsoft.VisualBasic.Left(sTableName, 2) & mCurAcct & iCurYear & Mid(sTableName, 3)
            Case Else
                Return sTableName
        End Select
    End Function
    ''' <summary>
    ''' Checks for a column by opening an ADO recordset that selects it (cursor type 3, lock type 1)
    ''' on m_sConn. Any error, such as a missing table or column, leaves the result False; a query
    ''' that opens returns True.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo L0
        Dim ts As String
        Dim sSQL As String
        Dim Rs As Object

        fn_Check = False

        sSQL = " select " & sField & " from " & sTable
        Rs = CreateObject("ADODB.Recordset")
        Rs.Open(sSQL, m_sConn, 3, 1)
        Rs.Close()
        fn_Check = True
        Exit Function
L0:
    End Function
End Class
