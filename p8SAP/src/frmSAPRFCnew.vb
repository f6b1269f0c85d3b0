' Collects ledger data either from an SAP system over RFC or from a folder of text files, and
' turns it into the host framework's financial export files. The tree loaders fill a client →
' company → account-structure tree, either through the SAP.Functions COM control (tables T000,
' T001, T004, T002) or from the matching .txt files through the Jet text driver. Picking a leaf
' sets the shared m_MANDT, m_BUKRS, m_KTOPL and m_SAKLN fields that later queries filter on. A run
' starts in OnTranProc, walks the checked leaves on a background worker, and OnMyTranProc dumps
' SAP tables to text files before running Jet SQL over them.
Imports SysProg
Imports p8Form
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports System.IO

''' <summary>
''' Inherits the host form, which supplies TVItems, cobServer, txtUID, txtPWD, pnCtrlKind, chkTest,
''' the year and period selectors, and the export class used throughout.
''' </summary>
Public Class frmSAPRFCnew
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form at start-up; it also carries the P8Client that runs every
    ''' Jet query and the progress helper shared with the base export code.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim mDBName As String = ""
    ''' <summary>
    ''' Jet text-driver connection string. OnLoadOrg sets it to the chosen folder in file mode, and
    ''' OnMyTranProc sets it to the temp export folder in RFC mode; every loader and OnTranGLVoucher
    ''' reuse it.
    ''' </summary>
    Dim m_sConn As String = ""

    ''' <summary>
    ''' MANDT of the selected leaf row; every RFC OPTIONS line and Jet WHERE clause filters on it.
    ''' </summary>
    Dim m_MANDT As String

    ''' <summary>
    ''' BUKRS of the leaf's parent company node; it filters every company-level query.
    ''' </summary>
    Dim m_BUKRS As String
    ''' <summary>
    ''' KTOPL of the selected leaf; it limits the SKA1 rows in the account query.
    ''' </summary>
    Dim m_KTOPL As String
    ''' <summary>
    ''' Taken from DDLLang.SelectedValue (the SPRAS value) when a run starts; it filters the SKAT
    ''' dump and the account texts.
    ''' </summary>
    Dim m_SPRAS As String
    ''' <summary>
    ''' Account code length from the leaf's SAKLN column, raised to at least 10 in OnLoadYear. Every
    ''' query keeps only the rightmost this-many characters of an account number.
    ''' </summary>
    Dim m_SAKLN As Long

    ''' <summary>
    ''' Row tagged on the selected or currently processed leaf; its third column (SAKLN) feeds
    ''' m_SAKLN.
    ''' </summary>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Progress window and background worker for a run; created in OnTranProc and reported to by
    ''' every export step.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper

    Dim iMaxProjectCount As Int32
    ''' <summary>
    ''' Class-level counter that OnTranGLBal and CompleteProc both use as their loop variable.
    ''' </summary>
    Dim i As Int32

    Dim m_dbArr() As ArrayList = Nothing

    ''' <summary>
    ''' Copy of the base form's year, taken at the start of OnMyTranProc so the helper queries can
    ''' read it.
    ''' </summary>
    Dim CurYear As Integer

    ''' <summary>
    ''' Copies of the base period range; BegPeriod..EndPeriod drive the balance and voucher loops.
    ''' </summary>
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer

    Dim m_DataBaseType As eDataBaseType

    ''' <summary>
    ''' Export-information kinds for the run; the financial steps run only when it contains
    ''' iExportInfo_Fin.
    ''' </summary>
    Dim iExportInfo As ArrayList

    Dim TmpData As DataTable
    ''' <summary>
    ''' Built in OnInitCotrl. Index 0 (R3) selects GLT0, any other value FAGLFLEXT.
    ''' </summary>
    Dim DDLVersion As ComboBox
    ''' <summary>
    ''' Built in OnInitCotrl. Index 0 creates SAP.Functions, any other value SAP.Functions.unicode.
    ''' </summary>
    Dim DDLType As ComboBox
    ''' <summary>
    ''' Built in OnInitCotrl. The selected index maps to iType 9, 99, 999 or 9999 in iniTranPar.
    ''' </summary>
    Dim DDLLevel As ComboBox
    ''' <summary>
    ''' Bound to the T002 language list; its SelectedValue is the SPRAS used for account texts.
    ''' </summary>
    Dim DDLLang As ComboBox
    ''' <summary>
    ''' Late-bound SAP logon connection, kept for the life of the form so the tree loaders and the
    ''' exports share one session.
    ''' </summary>
    Dim sSapConn
    ''' <summary>
    ''' SAP.Functions collection created at logon; its Connection property supplies sSapConn.
    ''' </summary>
    Dim sSapFun
    ''' <summary>
    ''' RFC_READ_TABLE function object added to sSapFun. xExportFile and OnTranGLVoucher both reuse
    ''' it, so each clears the OPTIONS and FIELDS rows left by the previous use before filling them.
    ''' </summary>
    Dim RFC_READ_TABLE
    Public Const strSeperator As String = "|"
    ''' <summary>
    ''' Temp folder &lt;temp&gt;\&lt;company&gt;_RFC\&lt;year&gt; that receives the RFC dumps; it is
    ''' emptied again after a non-test run.
    ''' </summary>
    Dim mExportPath As String
    ''' <summary>
    ''' Magnitude code from DDLLevel: 9, 99, 999 or 9999, passed on to xExportFile.
    ''' </summary>
    Dim iType As Integer
    ''' <summary>
    ''' Zero-based index of the T002 row whose LAISO matches the logon language; it is selected in
    ''' DDLLang after binding.
    ''' </summary>
    Dim izh As Int32
    ''' <summary>
    ''' True when DDLVersion index 0 (R3) is selected. It switches the balance tables between GLT0
    ''' filtered on BUKRS and FAGLFLEXT filtered on RBUKRS.
    ''' </summary>
    Dim mbIsR3 As Boolean
    ''' <summary>
    ''' Table list built by xCreateTableObject: sixteen rows, each with a name, a field list and
    ''' OPTIONS lines.
    ''' </summary>
    Dim vObject

    ''' <summary>
    ''' Test mode, read from chkTest. It caps the voucher headers at ten and, on completion, opens
    ''' the export folder instead of deleting its files.
    ''' </summary>
    Dim bTest As Boolean = False

    ''' <summary>
    ''' Calls the base start-up twice: first with Nothing, then again after mFormInfo describes a
    ''' text-file data source, local-file collection and the financial export kind. Only after that
    ''' are the extra combo boxes built.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.IntArrDataBaseType = New Int32() {eDataBaseType.eDB_TextCVS}

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Int32() {eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = eDataBaseType.eDB_TextCVS
        '添加取数据目录功能
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.txt"
        mFormInfo.DataFileCaption = "SAP数据文件 (*.txt)"


        MyBase.OnP8Start(mFormInfo)
        OnInitCotrl()

    End Sub

    ''' <summary>
    ''' Has no body, so it always returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Offers no search results; it always returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function

    ''' <summary>
    ''' Rebuilds the tree as client → company code → account-structure nodes. A company row hangs
    ''' under the client row with the same MANDT, and a T004 row hangs under each company with the
    ''' same MANDT and KTOPL, so one T004 row can appear under several companies. If any loader
    ''' returns Nothing, the tree stays empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Me.TVItems.Nodes.Clear()

        ' Unbinds the language combo first so OnLoadLang can rebind it to a fresh list.
        DDLLang.DataSource = Nothing


        Dim orgdt As DataTable
        Dim Compdt As DataTable
        Dim Acctdt As DataTable


        orgdt = OnLoadOrg()
        If orgdt Is Nothing Then Exit Sub
        Compdt = OnLoadComp()
        If Compdt Is Nothing Then Exit Sub
        Acctdt = OnLoadAcct()
        If Acctdt Is Nothing Then Exit Sub

        ' Runs after OnLoadOrg, which set DDLLang.Text to the logon language that OnLoadLang tries
        ' to match.
        OnLoadLang()

        Dim i, j, k As Integer
        Dim Node, NodeChild, myNode As TreeNode

        For i = 0 To orgdt.Rows.Count - 1
            myNode = New TreeNode
            myNode.Text = orgdt.Rows(i).Item("Display")
            myNode.Tag = orgdt.Rows(i)
            ' Example: client 100 whose company 1000 uses KTOPL INT gets the path 100(...) →
            ' 1000(...) → INT.
            For j = 0 To Compdt.Rows.Count - 1
                If orgdt.Rows(i).Item("MANDT") = Compdt.Rows(j).Item("MANDT") Then
                    NodeChild = New TreeNode
                    NodeChild.Text = Compdt.Rows(j).Item("Display")
                    NodeChild.Tag = Compdt.Rows(j)
                    For k = 0 To Acctdt.Rows.Count() - 1
                        If orgdt.Rows(i).Item("MANDT") = Acctdt.Rows(k).Item("MANDT") And _
                           Compdt.Rows(j).Item("KTOPL") = Acctdt.Rows(k).Item("KTOPL") Then
                            Node = New TreeNode
                            Node.Text = Acctdt.Rows(k).Item("Display")
                            Node.Tag = Acctdt.Rows(k)
                            NodeChild.Nodes.Add(Node)
                        End If
                    Next
                    myNode.Nodes.Add(NodeChild)
                End If
            Next

            Me.TVItems.Nodes.Add(myNode)
        Next

        ' Base helper that selects the first account leaf once the tree is complete.
        Me.OnSelectFristAcct(Me.TVItems)

        Exit Sub
L0:
        ' Errors while building are shown in an information box; nodes already added stay in the
        ' tree.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information, "")
    End Sub

    ''' <summary>
    ''' Only nodes tagged with an AcctData row (the leaves) change state; client and company nodes
    ''' are ignored. The leaf supplies MANDT and KTOPL, and its parent company node supplies BUKRS
    ''' and the company caption. The year and period lists are then reloaded.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0

        If e.Tag.GetType Is GetType(DataRow) Then
            If DirectCast(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = CType(e.Tag, DataRow)

                m_MANDT = DirectCast(e.Tag, DataRow).Item("MANDT")
                m_KTOPL = DirectCast(e.Tag, DataRow).Item("KTOPL")
                m_BUKRS = DirectCast(e.Parent.Tag, DataRow).Item("BUKRS")

                Me.sCompanyName = e.Parent.Text

                ' Must follow the vAcct assignment, because OnLoadYear reads vAcct(2).
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If

        Else

        End If

        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Returns the client list (MANDT, MTEXT, Display), either from SAP over RFC or from T000.txt
    ''' in the chosen folder, and Nothing on any failure. In RFC mode it also opens the session that
    ''' later RFC calls reuse, so it must run before OnLoadComp, OnLoadAcct and OnLoadLang.
    ''' </summary>
    Private Function OnLoadOrg() As DataTable
        On Error GoTo L0

        Dim i As Integer
        Dim strSQL As String

        Dim TmpDT As New DataTable


        Dim pOrgData, pSignData As Object

        pOrgData = Nothing
        pSignData = Nothing

        Dim xSPSData As Object = Nothing
        Dim dt As DataTable = Nothing
        Dim Rowdt As DataRow
        If Me.mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            ' Logs off any previous session so a new login picks up a changed server or encoding
            ' choice.
            If TypeName(sSapConn) = "Nothing" Or TypeName(sSapConn) = "Empty" Then
                sSapConn = Nothing
            Else
                sSapConn.logoff()
                sSapConn = Nothing
            End If


            ' The COM class is chosen only here, so a change in DDLType takes effect at the next
            ' logon.
            If DDLType.SelectedIndex = 0 Then
                sSapFun = CreateObject("SAP.Functions")
            Else
                sSapFun = CreateObject("SAP.Functions.unicode")
            End If



            sSapConn = sSapFun.Connection

            ' A failed logon shows a message and returns Nothing; the form fields below are filled
            ' only from a live session.
            If Not sSapConn.logon(0, False) Then
                CommLib.ModPub.MsgBox("连接失败", MsgBoxStyle.OkOnly, "")
                Return dt
            End If
            ' Echoes the session's server and user into the form; the password box shows only a
            ' mask.
            Me.cobServer.Text = sSapConn.ApplicationServer
            Me.txtUID.Text = sSapConn.User
            Me.txtPWD.Text = "******"

            Me.DDLLang.Text = sSapConn.Language

            ' Falls back to ZH when the session reports no language, so OnLoadLang still has
            ' something to match.
            If Trim(sSapConn.Language) = "" Then Me.DDLLang.Text = "ZH"


            ' Kept in the field for the export phase; xGetRfcVar builds its own function object
            ' for each call.
            RFC_READ_TABLE = sSapFun.Add("RFC_READ_TABLE")

            pOrgData = New Object(1) {}

            pOrgData(0) = "MANDT"
            pOrgData(1) = "MTEXT"


            ' Reads MANDT and MTEXT from T000 with no OPTIONS, so every client comes back.
            xGetRfcVar(xSPSData, sSapConn, "T000", "", Me.DDLType.SelectedIndex, Nothing, pOrgData)
            If TypeName(xSPSData) = "Nothing" Or TypeName(xSPSData) = "Empty" Then
                CommLib.ModPub.MsgBox("集团公司不存在", MsgBoxStyle.OkOnly, "")
                Return dt
            End If

            TmpDT.TableName = "OrgData"
            TmpDT.Columns.Add("MANDT")
            TmpDT.Columns.Add("MTEXT")
            TmpDT.Columns.Add("Display")
            ' DATA rows start at 1, with the |-delimited line in column 1. For example, 100|Test
            ' gives MANDT 100, MTEXT Test and Display 100(Test).
            For i = 1 To UBound(xSPSData, 1)
                Rowdt = TmpDT.NewRow
                Rowdt.Item("MANDT") = Split(xSPSData(i, 1), "|")(0)
                Rowdt.Item("MTEXT") = Split(xSPSData(i, 1), "|")(1)
                Rowdt.Item("Display") = Split(xSPSData(i, 1), "|")(0) & "(" & Split(xSPSData(i, 1), "|")(1) & ")"

                TmpDT.Rows.Add(Rowdt)
            Next
        Else
            ' File mode needs cobServer.Text to be an existing folder; the placeholder text from
            ' OnInitCotrl fails this test and yields Nothing.
            If Not System.IO.Directory.Exists(Me.cobServer.Text) Or Me.cobServer.Text = "" Then
                Return dt
            End If
            ' HDR=Yes takes column names from the first line of each file, which matches the
            ' quoted header line that xExportFile writes. IMEX=1 reads mixed columns as text.
            m_sConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.cobServer.Text & ";Extended Properties=""text;HDR=Yes;IMEX=1;FMT=Delimited(,)"""
            ' Jet builds Display by string concatenation in the same MANDT(MTEXT) format as the
            ' RFC branch.
            strSQL = "Select MANDT,MTEXT,MANDT+'('+MTEXT+')' as Display from " & fn_TBName("T000")

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            TmpDT = mFormInfo.MyP8Client.GetDataTable


        End If

        Return TmpDT
L0:
        ' Error 429 means the COM class could not be created, and is reported as a missing SAP
        ' GUI. Any other error is shown as is. Both paths return Nothing.
        If Err.Number = 429 Then
            CommLib.ModPub.MsgBox("该机器未安装SAP GUI客户端，请安装后采集!", MsgBoxStyle.Information, "")
            Return dt
        Else
            CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information, "")
            Return dt
        End If

    End Function

    ''' <summary>
    ''' Returns the company-code list for all clients, with Display set to BUKRS(BUTXT). RFC mode
    ''' needs the session opened by OnLoadOrg, and file mode reuses m_sConn. Returns Nothing when
    ''' RFC gives no rows.
    ''' </summary>
    Private Function OnLoadComp()
        Dim i As Integer
        Dim strSQL As String

        Dim TmpDT As New DataTable


        Dim pCompData, pSignData As Object

        pCompData = Nothing
        pSignData = Nothing
        Dim xSPSData As Object = Nothing
        Dim dt As DataTable = Nothing
        Dim Rowdt As DataRow
        If Me.mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            ' This field order fixes the split positions below: 0 MANDT, 1 BUKRS, 2 BUTXT, 3
            ' KTOPL, 4 SPRAS.
            pCompData = New Object(4) {}

            pCompData(0) = "MANDT"
            pCompData(1) = "BUKRS"
            pCompData(2) = "BUTXT"
            pCompData(3) = "KTOPL"
            pCompData(4) = "SPRAS"


            xGetRfcVar(xSPSData, sSapConn, "T001", "", Me.DDLType.SelectedIndex, pSignData, pCompData)
            If TypeName(xSPSData) = "Nothing" Or TypeName(xSPSData) = "Empty" Then
                Return dt
            End If

            TmpDT.TableName = "CompData"
            TmpDT.Columns.Add("MANDT")
            TmpDT.Columns.Add("BUKRS")
            TmpDT.Columns.Add("BUTXT")
            TmpDT.Columns.Add("KTOPL")
            TmpDT.Columns.Add("SPRAS")
            TmpDT.Columns.Add("Display")
            For i = 1 To UBound(xSPSData, 1)
                Rowdt = TmpDT.NewRow
                Rowdt.Item("MANDT") = Split(xSPSData(i, 1), "|")(0)
                Rowdt.Item("BUKRS") = Split(xSPSData(i, 1), "|")(1)
                Rowdt.Item("BUTXT") = Split(xSPSData(i, 1), "|")(2)
                ' KTOPL is the value OnLoadTree uses to hang T004 rows under each company.
                Rowdt.Item("KTOPL") = Split(xSPSData(i, 1), "|")(3)
                Rowdt.Item("SPRAS") = Split(xSPSData(i, 1), "|")(4)
                Rowdt.Item("Display") = Split(xSPSData(i, 1), "|")(1) & "(" & Split(xSPSData(i, 1), "|")(2) & ")"
                TmpDT.Rows.Add(Rowdt)

            Next
        Else
            strSQL = "Select MANDT,BUKRS,BUTXT,KTOPL,SPRAS,BUKRS+'('+BUTXT+')' as Display " & _
                " from " & fn_TBName("T001")

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            TmpDT = mFormInfo.MyP8Client.GetDataTable

        End If


        Return TmpDT
    End Function

    ''' <summary>
    ''' Returns T004 rows (MANDT, KTOPL, SAKLN) in a table named AcctData. OnLoadTreeItem checks
    ''' that name to recognise leaf nodes, so the file branch also sets it after its query.
    ''' </summary>
    Private Function OnLoadAcct()
        Dim i As Integer
        Dim strSQL As String

        Dim TmpDT As New DataTable


        Dim pProviData, pTable, pSignData As Object

        pProviData = Nothing
        pTable = Nothing
        pSignData = Nothing
        Dim xSPSData As Object = Nothing
        Dim dt As DataTable = Nothing
        Dim Rowdt As DataRow
        If Me.mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            pProviData = New Object(2) {}


            pProviData(0) = "MANDT"
            pProviData(1) = "KTOPL"
            pProviData(2) = "SAKLN"

            xGetRfcVar(xSPSData, sSapConn, "T004", "", Me.DDLType.SelectedIndex, pSignData, pProviData)
            If TypeName(xSPSData) = "Nothing" Or TypeName(xSPSData) = "Empty" Then
                Return dt
            End If
            TmpDT.TableName = "AcctData"
            TmpDT.Columns.Add("MANDT")
            TmpDT.Columns.Add("KTOPL")
            TmpDT.Columns.Add("SAKLN")
            TmpDT.Columns.Add("Display")
            ' The loop runs from 0 but reads row i+1, so it covers the same rows 1..UBound as the
            ' other loaders.
            For i = 0 To UBound(xSPSData, 1) - 1
                Rowdt = TmpDT.NewRow
                Rowdt.Item("MANDT") = Split(xSPSData(i + 1, 1), "|")(0)
                Rowdt.Item("KTOPL") = Split(xSPSData(i + 1, 1), "|")(1)
                ' SAKLN is the third column, the one OnLoadYear reads as vAcct(2).
                Rowdt.Item("SAKLN") = Split(xSPSData(i + 1, 1), "|")(2)
                Rowdt.Item("Display") = Split(xSPSData(i + 1, 1), "|")(1)
                TmpDT.Rows.Add(Rowdt)
            Next
        Else
            strSQL = "Select MANDT,KTOPL,SAKLN,KTOPL as Display " & _
                " from " & fn_TBName("T004")

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            TmpDT = mFormInfo.MyP8Client.GetDataTable
            TmpDT.TableName = "AcctData"
        End If


        Return TmpDT
    End Function

    ''' <summary>
    ''' Fills DDLLang from T002, with LAISO as the shown text and SPRAS as the value that iniTranPar
    ''' later reads into m_SPRAS. Shows a message and leaves the combo unbound when no rows come
    ''' back.
    ''' </summary>
    Private Sub OnLoadLang()
        Dim strSQL As String

        Dim TmpDT As ArrayList

        Dim pLangp, pTrancknm, pSignData As Object
        Dim xSPSData As Object = Nothing
        Dim dt As DataTable = Nothing
        Dim i As Integer

        pLangp = Nothing
        pTrancknm = Nothing
        pSignData = Nothing


        Dim item As ListItem

        If Me.mFormInfo.eCollectStyle = eCollectStyle.eAcct Then


            pTrancknm = New Object(1) {}
            pTrancknm(0) = "SPRAS"
            pTrancknm(1) = "LAISO"
            pSignData = Nothing
            xGetRfcVar(xSPSData, sSapConn, "T002", "", Me.DDLType.SelectedIndex, pSignData, pTrancknm)

            If TypeName(xSPSData) = "Nothing" Or TypeName(xSPSData) = "Empty" Then
                CommLib.ModPub.MsgBox("语言信息不存在", MsgBoxStyle.OkOnly, "")
                Exit Sub
            End If
            TmpDT = New ArrayList

            For i = 1 To UBound(xSPSData, 1)
                item = New ListItem

                item.Text = Split(xSPSData(i, 1), "|")(1)
                item.Value = Split(xSPSData(i, 1), "|")(0)
                TmpDT.Add(item)
                ' The match is found before binding, because assigning DataSource changes
                ' DDLLang.Text. If nothing matches, izh keeps its earlier value, initially 0. For
                ' example, a matching third row gives izh 2.
                If UCase(Split(xSPSData(i, 1), "|")(1)) = UCase(Me.DDLLang.Text) Then izh = i - 1
            Next


            Me.DDLLang.DataSource = TmpDT
            Me.DDLLang.DisplayMember = "Text"
            Me.DDLLang.ValueMember = "Value"


            Me.DDLLang.SelectedIndex = izh

        Else

            strSQL = "Select SPRAS ,LAISO  " & _
                " from " & fn_TBName("T002")

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = strSQL
            dt = mFormInfo.MyP8Client.GetDataTable
            If TypeName(dt) = "Nothing" Or TypeName(dt) = "Empty" Then
                CommLib.ModPub.MsgBox("语言信息不存在", MsgBoxStyle.OkOnly, "")
                Exit Sub
            End If

            ' File mode binds the DataTable directly and does no language pre-selection.
            Me.DDLLang.DataSource = dt
            Me.DDLLang.DisplayMember = "LAISO"
            Me.DDLLang.ValueMember = "SPRAS"
        End If

    End Sub

    ''' <summary>
    ''' Builds two rows of extra controls inside the base form's pnCtrlKind: encoding and magnitude
    ''' on the first, version and language on the second. Each combo sits just right of its label,
    ''' using the label's measured width.
    ''' </summary>
    Private Sub OnInitCotrl()
        Dim lblDJL As New Label
        Dim lblversion As New Label
        Dim Lbltype As New Label
        Dim LvlLang As New Label
        Dim panelType, panelver As New Panel


        '第一行：编码，量级
        lblDJL.Text = "编码方式:"
        lblDJL.AutoSize = True
        panelType.Controls.Add(lblDJL)
        DDLType = New ComboBox
        ' Index 0 leads OnLoadOrg to create SAP.Functions; index 1 leads it to
        ' SAP.Functions.unicode.
        DDLType.Items.Add("默认(改变后需重新登录方能生效)")
        DDLType.Items.Add("UniCode")
        DDLType.Width = 158
        DDLType.SelectedIndex = 0
        DDLType.Location = New Point(lblDJL.Location.X + lblDJL.Width - 1, lblDJL.Location.Y)
        panelType.Controls.Add(DDLType)

        Lbltype.Text = "量级:"
        Lbltype.AutoSize = True
        Lbltype.Location = New Point(DDLType.Location.X + DDLType.Width + 6, DDLType.Location.Y)
        panelType.Controls.Add(Lbltype)

        DDLLevel = New ComboBox
        ' Indexes 0 to 3 map to iType 9, 99, 999 and 9999 in iniTranPar.
        DDLLevel.Items.Add("默认(十)")
        DDLLevel.Items.Add("百(百万)")
        DDLLevel.Items.Add("千(千万)")
        DDLLevel.Items.Add("万(亿)")
        DDLLevel.Width = 206
        DDLLevel.SelectedIndex = 0
        DDLLevel.Location = New Point(Lbltype.Location.X + Lbltype.Width + 1, Lbltype.Location.Y)
        panelType.Controls.Add(DDLLevel)


        ' Both rows dock to the top of pnCtrlKind with AutoSize, so they stack without fixed
        ' coordinates.
        panelType.Dock = DockStyle.Top
        panelType.AutoSize = True
        Me.pnCtrlKind.Controls.Add(panelType)


        '第二行：版本语言 
        lblversion.Text = "版本信息:"
        lblversion.AutoSize = True
        panelver.Controls.Add(lblversion)
        DDLVersion = New ComboBox
        ' Index 0 (R3) sets mbIsR3, which chooses GLT0 over FAGLFLEXT.
        DDLVersion.Items.Add("R3")
        DDLVersion.Items.Add("ECC")
        DDLVersion.Width = 158
        DDLVersion.SelectedIndex = 0
        DDLVersion.Location = New Point(lblversion.Location.X + lblversion.Width - 1, lblversion.Location.Y)
        panelver.Controls.Add(DDLVersion)

        LvlLang.Text = "语言:"
        LvlLang.AutoSize = True
        LvlLang.Location = New Point(DDLVersion.Location.X + DDLVersion.Width + 6, DDLVersion.Location.Y)
        panelver.Controls.Add(LvlLang)

        Me.DDLLang = New ComboBox
        Me.DDLLang.Width = 206
        DDLLang.Location = New Point(LvlLang.Location.X + LvlLang.Width + 1, LvlLang.Location.Y)
        panelver.Controls.Add(DDLLang)

        panelver.Dock = DockStyle.Top
        panelver.AutoSize = True
        Me.pnCtrlKind.Controls.Add(panelver)


        ' Puts placeholder text in an empty server box. That text is not a folder, so in file mode
        ' OnLoadOrg returns Nothing until a real path replaces it.
        If Me.cobServer.Text = "" Then Me.cobServer.Text = "请点击密码后按钮，并输入远程RFC连接参数"

    End Sub


    ''' <summary>
    ''' Ignores its arguments. It clears the base list, sets m_SAKLN from the selected T004 row,
    ''' then offers years from 20 before to 5 after the current year. vAcct must be set first, which
    ''' OnLoadTreeItem and iniTranPar do.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        ' Val turns a blank or non-numeric SAKLN into 0, and the next check raises anything below
        ' 10 to 10. For example, 6 becomes 10 and 12 stays 12.
        Me.m_SAKLN = Val(Me.vAcct(2))
        If Me.m_SAKLN < 10 Then
            Me.m_SAKLN = 10
        End If

        iStartYear = DateAndTime.Year(Today) - 20
        iEndYear = DateAndTime.Year(Today) + 5
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function
    ''' <summary>
    ''' Ignores its argument and offers periods 1 to 16, matching the HSL01..HSL16 and UM01..UM16
    ''' columns dumped from SAP.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)

        Dim arr As New ArrayList
        Dim i As Integer
        For i = 0 To 15
            arr.Add(i + 1)
        Next

        MyBase.OnLoadPeriod(arr)

    End Function

    ''' <summary>
    ''' Depth-first walk over the tree. For every checked leaf with a DataRow tag, it adds the
    ''' caption of the leaf's grandparent (client) node to TmpdbArr; every other node is recursed
    ''' into. Two checked accounts under one client add that caption twice.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean


        Dim tn As TreeNode


        For Each tn In e.Nodes()

            If tn.Checked AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(tn.Parent.Parent.Text)
            Else
                GetTranTable(tn, TmpdbArr)
            End If
        Next


    End Function

    ''' <summary>
    ''' Passes the captions collected from the checked leaves to the base, in place of the dbname
    ''' list it received.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim TmpdbArr As New ArrayList
        GetTranTable(Me.TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)

    End Sub

    ''' <summary>
    ''' Same walk as GetTranTable, but each checked leaf is processed at once through iniTranPar, so
    ''' leaves are exported one after another in tree order. It runs on the worker thread, called
    ''' from WorkProc.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tn As TreeNode

        For Each tn In e.Nodes()

            If tn.Checked AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(tn)
            Else
                GetNode(tn)
            End If
        Next


    End Function

    ''' <summary>
    ''' Loads the shared selection fields from a leaf and its company parent and reads the version,
    ''' language and magnitude combos. It then starts the base batch for that leaf. For example,
    ''' DDLLevel index 2 gives iType 999.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        m_MANDT = DirectCast(e.Tag, DataRow).Item("MANDT")
        m_KTOPL = DirectCast(e.Tag, DataRow).Item("KTOPL")
        m_BUKRS = DirectCast(e.Parent.Tag, DataRow).Item("BUKRS")
        Me.sCompanyName = e.Parent.Text
        mbIsR3 = IIf(DDLVersion.SelectedIndex = 0, True, False)
        ' SelectedValue is SPRAS in both modes, because both bindings use SPRAS as the value
        ' member.
        m_SPRAS = Me.DDLLang.SelectedValue

        If DDLLevel.SelectedIndex = 0 Then
            iType = 9
        ElseIf DDLLevel.SelectedIndex = 1 Then
            iType = 99
        ElseIf DDLLevel.SelectedIndex = 2 Then
            iType = 999
        Else
            iType = 9999
        End If

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates input, disables the controls, and runs the work on the progress helper, which is
    ''' cast to BackgroundWorker to hook DoWork and RunWorkerCompleted. Returns False right away;
    ''' CompleteProc reports the outcome.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If Not MyBase.OnCheckInput() Then Exit Function

        MyBase.EnableTranStatus(False)


        TranPgr = New SysProg.AsyncHelper(Me, SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler DirectCast(TranPgr, System.ComponentModel.BackgroundWorker).DoWork, AddressOf WorkProc
        AddHandler DirectCast(TranPgr, System.ComponentModel.BackgroundWorker).RunWorkerCompleted, AddressOf CompleteProc


        ' The step count comes from the shared step manager for this form.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)

        ' Shares the helper with the base export code through the form settings.
        mFormInfo.TranPgr = TranPgr
        DirectCast(TranPgr, System.ComponentModel.BackgroundWorker).RunWorkerAsync()

    End Function


    ''' <summary>
    ''' Worker-thread body. Any exception becomes its message in e.Result, which CompleteProc treats
    ''' as failure; the progress window is closed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim ex As Exception

        Try


            Call Me.GetNode(Me.TVItems)
        Catch ex
            e.Result = ex.Message
        Finally
            Me.TranPgr.DisposeProgress()
        End Try


    End Sub

    ''' <summary>
    ''' Re-enables the controls and reports either the error text or success. It then opens the
    ''' export folder in test mode, or otherwise deletes the dumped files.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)

        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
        Else
            MyBase.OnTranBatchOK()
        End If

        Dim vitem As String
        If bTest = True Then
            System.Diagnostics.Process.Start(mExportPath)
        Else
            ' Parses as (xGetFolderName(...) = "") = False, so the deletion runs only when the
            ' folder lists at least one entry.
            If xGetFolderName(mExportPath) = "" = False Then
                Dim tmpstr
                tmpstr = Split(xGetFolderName(mExportPath), "|")
                ' Uses the class-level i, which OnTranGLBal also uses.
                For i = 0 To UBound(tmpstr)
                    vitem = mExportPath & "\" & tmpstr(i)
                    System.IO.File.Delete(vitem)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the export for the current leaf. In RFC mode it first rebuilds
    ''' &lt;temp&gt;\&lt;company&gt;_RFC\&lt;year&gt; as a folder of text dumps and points the Jet
    ''' connection at it. In either mode it then writes the definition file and runs the enabled
    ''' financial steps in a fixed order. Any runtime error is logged to sTmpExportPath and returns
    ''' False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        On Error GoTo L1

        Dim i As Integer, j As Long
        Dim lRet As Long
        Dim sStr As String
        OnMyTranProc = False

        m_dbArr = Nothing

        CurYear = Me.iCurYear

        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        ' Output goes to the base form's temporary path; mExportPath holds only the source dumps.
        Me.sExportPath = Me.sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1
        bTest = chkTest.Checked
        sStr = ""

        OnMyTranProc = False

        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            Me.TranPgr.SetTipText("正在创建主文件...")
            ' Example: company node 1000(Name) and year N give %TEMP%\1000(Name)_RFC\N.
            mExportPath = IO.Path.GetTempPath & Me.sCompanyName & "_RFC\" & CurYear

            m_sConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mExportPath & ";Extended Properties=""text;HDR=Yes;IMEX=1;FMT=Delimited(,)"""

            m_DataBaseType = eDataBaseType.eDB_TextCVS

            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

            Dim vitem As String
            Dim tmpstr
            ' Deletes leftovers first because xExportFile and OnTranGLVoucher open their files in
            ' append mode.
            If xGetFolderName(mExportPath) = "" = False Then
                tmpstr = Split(xGetFolderName(mExportPath), "|")

                For j = 0 To UBound(tmpstr)
                    vitem = mExportPath & "\" & tmpstr(j)
                    System.IO.File.Delete(vitem)
                Next
            End If

            ' The folder is created only after the cleanup; the cleanup finds nothing to delete
            ' when the folder does not yet exist.
            If Not System.IO.Directory.Exists(mExportPath) Then
                CommLib.clsFile.xCreateDir(mExportPath)
            End If
            Me.TranPgr.SetTipText("正在创建临时文件...")
            Dim RFC_READ_TABLE_OBJECT
            ' Returns a 16×3 array: column 0 names the output file, column 1 lists the fields
            ' separated by three spaces, and column 2 holds the OPTIONS lines.
            RFC_READ_TABLE_OBJECT = xCreateTableObject(m_MANDT, m_BUKRS, m_SPRAS, CurYear, BegPeriod, EndPeriod, mbIsR3)

            If TypeName(sSapConn) = "Nothing" Or TypeName(sSapConn) = "Empty" Then Exit Function

            ' Logs on again if the session reports it is no longer connected.
            If sSapConn.IsConnected <> "1" Then
                sSapConn.logon(0, True)
            End If

            Dim vWhere
            For j = 0 To UBound(RFC_READ_TABLE_OBJECT)
                ' Turns the three-space field list into an array. This local vWhere is passed in
                ' the vField position of xExportFile, and column 2 is passed in the vWhere
                ' position.
                ReDim vWhere(UBound(Split(RFC_READ_TABLE_OBJECT(j, 1), "   ")))
                For i = 0 To UBound(Split(RFC_READ_TABLE_OBJECT(j, 1), "   "))

                    vWhere(i) = Split(RFC_READ_TABLE_OBJECT(j, 1), "   ")(i)

                Next
                Me.TranPgr.SetTipText("正在导出" & RFC_READ_TABLE_OBJECT(j, 0) & "数据...")
                ' Progress runs over 25 steps, with the current position j+1.
                Me.TranPgr.SetProgressStep(25, j + 1)
                ' The part before the underscore is the SAP table queried, so KNC1_S and KNC1_H
                ' are both read from KNC1, with different columns, into separate files.
                lRet = xExportFile(mExportPath & "\" & RFC_READ_TABLE_OBJECT(j, 0) & ".txt", Me.RFC_READ_TABLE, Split(RFC_READ_TABLE_OBJECT(j, 0), "_")(0), sStr, Me.TranPgr, RFC_READ_TABLE_OBJECT(j, 2), vWhere, iType)
                ' A user cancel ends the run, and the function result is still False.
                If Me.TranPgr.Stoped Then Exit Function


                TranPgr.AddStep()

                ' sStr holds xExportFile's RFC error text; it is shown, but the loop goes on with
                ' the next table.
                If sStr <> "" Then
                    CommLib.ModPub.MsgBox(sStr, MsgBoxStyle.OkOnly, "")
                End If
            Next
        End If

        iExportInfo = IIf(iExportInfo Is Nothing, mArrExportInfo, iExportInfo)
        ' The period count is EndPeriod-BegPeriod+1; for example, periods 3 to 5 give 3.
        If Not Me.mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()

        ' ProjectType sets iMaxProjectCount to 1, as above, which Account and GLVoucher pass on.
        ' Any failed step ends the batch with False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only if its file type is in the user's export list (CheckExportFile).
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        ' Tells the export class the run finished before returning True.
        Me.mExportClass.OnExportOK()
        Return True
L1:
        ' Error path for the whole batch: logs the error text and returns False.
        CommLib.clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)

        Return False
    End Function

    ''' <summary>
    ''' Writes twelve monthly periods for CurYear through the export class, then advances the
    ''' progress bar. A failure or cancel returns False.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sStr As String

        sStr = ""

        OnTranPeriod = False

        If Not Me.mExportClass.xExportPeriod(Me.sExportPath, ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If Me.TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        Return True

    End Function

    ''' <summary>
    ''' Writes at most two project-type rows: ('C','KH') when KNB1 has any row for the client and
    ''' company, and ('S','GYS') when LFB1 does. DISTINCT collapses each branch to one row, so a
    ''' company with no vendors gets only the C row.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sStr As String

        sStr = ""

        OnTranProjectType = False
        iMaxProjectCount = 1

        sStr = "SELECT distinct 'C'"
        sStr = sStr & ",'KH'  as kh"

        sStr = sStr & " FROM  " & fn_TBName("KNB1")

        sStr = sStr & " where MANDT = '" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and BUKRS = '" & fn_SQLStr(m_BUKRS) & "'"

        sStr = sStr & " union all"
        sStr = sStr & " SELECT distinct 'S'"
        sStr = sStr & ",'GYS' as gys"

        sStr = sStr & " FROM  " & fn_TBName("LFB1")
        sStr = sStr & " where MANDT = '" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and BUKRS = '" & fn_SQLStr(m_BUKRS) & "'"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sStr, Me.TranPgr, False, 1, "") Then
            Exit Function
        End If

        If Me.TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        Return True


    End Function

    ''' <summary>
    ''' Lists customers (type C, KUNNR, NAME1) and vendors (type S, LIFNR, NAME1) assigned to the
    ''' selected company, each with an empty fourth column and two constant 1 columns. Rows are
    ''' sorted by type, then number.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sStr As String

        sStr = ""

        OnTranProject = False


        sStr = "SELECT 'C'"
        sStr = sStr & ",a.KUNNR"
        sStr = sStr & ",a.NAME1"
        sStr = sStr & ",''"

        sStr = sStr & ",1"
        sStr = sStr & ",1"

        sStr = sStr & " FROM  " & fn_TBName("KNA1", "a")
        sStr = sStr & " ," & fn_TBName("KNB1", "b")

        ' The join with KNB1 keeps only customers defined for m_BUKRS, since KNA1 alone is
        ' client-wide; the vendor branch does the same with LFB1.
        sStr = sStr & " where a.MANDT=b.MANDT"
        sStr = sStr & " and  a.KUNNR=b.KUNNR"
        sStr = sStr & " and b.MANDT = '" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and b.BUKRS = '" & fn_SQLStr(m_BUKRS) & "'"

        sStr = sStr & " union all"
        sStr = sStr & " SELECT 'S'"
        sStr = sStr & ",a.LIFNR"
        sStr = sStr & ",a.NAME1"

        sStr = sStr & ",''"

        sStr = sStr & ",1"
        sStr = sStr & ",1"

        sStr = sStr & " FROM  " & fn_TBName("LFA1", "a")
        sStr = sStr & " ," & fn_TBName("LFB1", "b")

        sStr = sStr & " where  a.MANDT=b.MANDT"
        sStr = sStr & " and  a.LIFNR=b.LIFNR"

        sStr = sStr & " and b.MANDT = '" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and b.BUKRS = '" & fn_SQLStr(m_BUKRS) & "'"
        sStr = sStr & " ORDER BY 1,2"


        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sStr, Me.TranPgr, False, 1, "") Then
            Exit Function
        End If

        If Me.TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Builds one account row per SAKNR of the company: the code is the rightmost m_SAKLN
    ''' characters, and the name is the SKAT text in m_SPRAS, falling back to the code when null.
    ''' Then come a class code, a constant 1, a flag and a C/S marker from MITKZ.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sStr As String

        sStr = ""
        OnTranAccount = False


        sStr = ""
        sStr = "select Right(b.SAKNR," & m_SAKLN & ") "
        ' max(iif(...)) picks the text for the chosen language out of the grouped rows;
        ' xSQL_IsNull wraps it, with the code as the fallback, for the configured database type.
        sStr = sStr & "," & xSQL_IsNull(Me.m_DataBaseType, "max(iif(t.SPRAS ='" & fn_SQLStr(Me.m_SPRAS) & "',t.TXT50,''))", "Right(b.SAKNR, " & m_SAKLN & ")")
        ' XBILK='X' gives 1; otherwise GVTYP='X' gives 5; anything else gives 6.
        sStr = sStr & " ,iif(a.XBILK='X',1,iif(a.GVTYP='X',5,6))"
        sStr = sStr & ",1"
        ' MITKZ K gives flag 1 and marker S, the vendor type used in OnTranProject; D gives flag 1
        ' and marker C, the customer type. Any other value gives 0 and an empty marker. For
        ' example, MITKZ D with XBILK X yields class 1, flag 1, C.
        sStr = sStr & ",iif(b.MITKZ='K',1,iif(b.MITKZ='D',1,0))"
        sStr = sStr & ",iif(b.MITKZ='K','S',iif(b.MITKZ='D','C',''))"
        sStr = sStr & ",''"
        sStr = sStr & " from " & fn_TBName("SKB1", "b")

        sStr = sStr & " , " & fn_TBName("SKA1", "a")
        sStr = sStr & " , " & fn_TBName("SKAT", "t")

        sStr = sStr & " where b.MANDT='" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and a.MANDT='" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and t.MANDT='" & fn_SQLStr(m_MANDT) & "'"
        sStr = sStr & " and b.BUKRS='" & fn_SQLStr(m_BUKRS) & "'"
        sStr = sStr & " and a.KTOPL='" & fn_SQLStr(Trim(m_KTOPL)) & "'"
        ' Because of the SPRAS filter, an account with no text in m_SPRAS gets no SKAT row and
        ' drops out of the inner join entirely.
        sStr = sStr & " and t.SPRAS='" & fn_SQLStr(Trim(m_SPRAS)) & "'"
        sStr = sStr & " and b.SAKNR=a.SAKNR"
        sStr = sStr & " and a.SAKNR=t.SAKNR"
        sStr = sStr & " and a.KTOPL=t.KTOPL"


        ' Grouping includes XBILK, GVTYP and MITKZ so they can appear unaggregated in the select
        ' list.
        sStr = sStr & " group by b.SAKNR,a.XBILK,a.GVTYP,b.MITKZ"
        sStr = sStr & " Order by 1"

        If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sStr, Me.TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If Me.TranPgr.Stoped Then
            Exit Function
        End If
        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Writes account balances in one of two layouts, chosen by OnIsZZGLBal. One layout gives a row
    ''' per account and period from BegPeriod to EndPeriod, with opening balance, debit and credit.
    ''' The other gives opening balances at BegPeriod for ledger accounts, plus customer and vendor
    ''' rows filed under their AKONT account.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sStr As String

        sStr = ""

        OnTranGLBal = False

        Dim j As Integer

        Dim bRet As Boolean


        bRet = CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo)
        If bRet Then


            ' Uses the class-level i as the period counter.
            For i = Me.BegPeriod To Me.EndPeriod
                If mbIsR3 Then
                    sStr = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                    sStr = sStr & " from("

                    sStr = sStr & "select right(RACCT," & m_SAKLN & ")  KM"
                    sStr = sStr & " ," & i & " QJ"
                    sStr = sStr & " ,sum(HSLVT)"
                    ' The opening balance for period i is HSLVT plus HSL01..HSL(i-1). For i=3 the
                    ' text is sum(HSLVT) + sum(HSL01) + sum(HSL02); for i=1 it is just sum(HSLVT).
                    For j = 1 To i - 1
                        sStr = sStr & " + sum(HSL" & Format(j, "00") & ")"
                    Next
                    sStr = sStr & " QCYE"
                    sStr = sStr & " ,0 QCSL"
                    sStr = sStr & " ,0 JFFS"
                    sStr = sStr & " ,0 DFFS"
                    sStr = sStr & " ,0 JFSL"
                    sStr = sStr & " ,0 DFSL"
                    sStr = sStr & " From " & fn_TBName("GLT0")
                    sStr = sStr & " where RCLNT='" & fn_SQLStr(m_MANDT) & "'"
                    sStr = sStr & " and BUKRS='" & fn_SQLStr(m_BUKRS) & "'"
                    sStr = sStr & " and RRCTY='0'"
                    sStr = sStr & " and ryear='" & CurYear & "'"
                    sStr = sStr & " group by RACCT,2"
                    sStr = sStr & " Union all"
                    sStr = sStr & " select  right(RACCT," & m_SAKLN & ")  KM"
                    sStr = sStr & " ," & i & " QJ"
                    sStr = sStr & " ,0 QCYE"
                    sStr = sStr & " ,0 QCSL"
                    ' The movement for period i goes to the debit column when DRCRK is S, and,
                    ' made positive with abs, to the credit column when it is H.
                    sStr = sStr & " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                    sStr = sStr & " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"
                    sStr = sStr & " ,0 JFSL"
                    sStr = sStr & " ,0 DFSL"

                    sStr = sStr & " From " & fn_TBName("GLT0")
                    sStr = sStr & " where RCLNT='" & fn_SQLStr(m_MANDT) & "'"
                    sStr = sStr & " and BUKRS='" & fn_SQLStr(m_BUKRS) & "'"
                    sStr = sStr & " and RRCTY='0'"
                    sStr = sStr & " and ryear='" & CurYear & "'"
                    sStr = sStr & ") a"
                    ' The outer query adds the opening and movement branches for each account and
                    ' period.
                    sStr = sStr & " group by a.KM,a.QJ"
                    sStr = sStr & " Order By 1,2"
                Else
                    sStr = " select a.KM,a.QJ,Sum(QCYE),Sum(QCSL),Sum(JFFS),Sum(DFFS),Sum(JFSL),Sum(DFSL)"
                    sStr = sStr & " from("

                    sStr = sStr & "select right(RACCT," & m_SAKLN & ")  KM"
                    sStr = sStr & " ," & i & " QJ"
                    sStr = sStr & " ,sum(HSLVT)"
                    For j = 1 To i - 1
                        sStr = sStr & " + sum(HSL" & Format(j, "00") & ")"
                    Next
                    sStr = sStr & " QCYE"
                    sStr = sStr & " ,0 QCSL"
                    sStr = sStr & " ,0 JFFS"
                    sStr = sStr & " ,0 DFFS"
                    sStr = sStr & " ,0 JFSL"
                    sStr = sStr & " ,0 DFSL"
                    sStr = sStr & " From " & fn_TBName("FAGLFLEXT")
                    sStr = sStr & " where RCLNT='" & fn_SQLStr(m_MANDT) & "'"
                    sStr = sStr & " and RBUKRS='" & fn_SQLStr(m_BUKRS) & "'"
                    sStr = sStr & " and RRCTY='0'"
                    sStr = sStr & " and ryear='" & CurYear & "'"
                    sStr = sStr & " group by RACCT,2"
                    sStr = sStr & " Union all"

                    sStr = sStr & " select right(RACCT," & m_SAKLN & ")  KM"
                    sStr = sStr & " ," & i & " QJ"
                    sStr = sStr & " ,0 QCYE"

                    sStr = sStr & " ,0 QCSL"

                    sStr = sStr & " ,decode(DRCRK,'S', HSL" & Format(i, "00") & ",0) JFFS"
                    sStr = sStr & " ,decode(DRCRK,'H', abs(HSL" & Format(i, "00") & "),0) DFFS"

                    sStr = sStr & " ,0 JFSL"
                    sStr = sStr & " ,0 DFSL"

                    sStr = sStr & " From " & fn_TBName("FAGLFLEXT")
                    sStr = sStr & " where RCLNT='" & fn_SQLStr(m_MANDT) & "'"
                    sStr = sStr & " and RBUKRS='" & fn_SQLStr(m_BUKRS) & "'"
                    sStr = sStr & " and RRCTY='0'"
                    sStr = sStr & " and ryear='" & CurYear & "'"
                    sStr = sStr & ") a"
                    sStr = sStr & " group by a.KM,a.QJ"
                    sStr = sStr & " Order By 1,2"
                End If


                ' The first period overwrites (append False), and later periods append (True) to
                ' the same GLBal output.
                If i = Me.BegPeriod Then
                    If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sStr, Me.TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sStr, Me.TranPgr, True, 1, "") Then Exit Function
                End If


            Next
            If Me.TranPgr.Stoped Then
                Exit Function
            End If
            TranPgr.AddStep()
        Else
            ' Opening balance at BegPeriod is HSLVT plus HSL01..HSL(BegPeriod-1); with BegPeriod 1
            ' the loop adds nothing. The second column is empty for plain ledger rows.
            sStr = ""
            If mbIsR3 Then
                sStr = "select right(RACCT," & m_SAKLN & ")"
                sStr = sStr & " ,''"
                sStr = sStr & " ,sum(HSLVT)"
                For i = 1 To Me.BegPeriod - 1
                    sStr = sStr & " + sum(HSL" & i.ToString("00") & ")"

                Next
                sStr = sStr & " ,0"
                sStr = sStr & " From " & fn_TBName("GLT0")
                sStr = sStr & " where RCLNT='" & fn_SQLStr(m_MANDT) & "'"
                sStr = sStr & " and BUKRS='" & fn_SQLStr(m_BUKRS) & "'"
                sStr = sStr & " and RRCTY='0'"
                sStr = sStr & " and ryear='" & CurYear & "'"
                sStr = sStr & " group by RACCT"
            Else
                sStr = "select right(RACCT," & m_SAKLN & ")"
                sStr = sStr & " ,''"
                sStr = sStr & " ,sum(HSLVT)"
                For i = 1 To Me.BegPeriod - 1
                    sStr = sStr & " + sum(HSL" & i.ToString("00") & ")"
                Next
                sStr = sStr & " ,0"
                sStr = sStr & " From " & fn_TBName("FAGLFLEXT")
                sStr = sStr & " where RCLNT='" & fn_SQLStr(m_MANDT) & "'"
                sStr = sStr & " and RBUKRS='" & fn_SQLStr(m_BUKRS) & "'"
                sStr = sStr & " and RRCTY='0'"
                sStr = sStr & " and ryear='" & CurYear & "'"

                sStr = sStr & " group by RACCT"
            End If
            sStr = sStr & " Union all"

            ' Customer opening balances are UMSAV plus each earlier month's debit (KNC1_S UMnnS)
            ' minus its credit (KNC1_H UMnnH), keyed by the customer's AKONT code and KUNNR. For
            ' example, BegPeriod 3 adds UM01S and UM02S and subtracts UM01H and UM02H.
            sStr = sStr & " select right(b.akont, " & m_SAKLN & ")"
            sStr = sStr & " , b.kunnr"
            sStr = sStr & " ,sum(a.umsav)"
            For i = 1 To Me.BegPeriod - 1
                sStr = sStr & " + sum(c.UM" & i.ToString("00") & "S)"
                sStr = sStr & " - sum(a.UM" & i.ToString("00") & "H)"
            Next

            sStr = sStr & " ,0"
            ' Jet needs the first join in brackets when two LEFT JOINs are chained.
            sStr = sStr & " From (" & fn_TBName("knc1_H", "a")
            sStr = sStr & " left join " & fn_TBName("KNb1", "b")
            sStr = sStr & " on a.mandt=b.mandt and a.kunnr=b.kunnr and a.bukrs=b.bukrs)"
            sStr = sStr & " left join " & fn_TBName("knc1_S", "c")
            sStr = sStr & " on c.mandt=b.mandt and c.kunnr=b.kunnr and c.bukrs=b.bukrs"
            sStr = sStr & " where a.mandt='" & fn_SQLStr(m_MANDT) & "'"
            sStr = sStr & " and a.bukrs='" & fn_SQLStr(m_BUKRS) & "'"
            sStr = sStr & " and a.gjahr='" & CurYear & "'"
            sStr = sStr & " group by b.akont,b.kunnr"
            sStr = sStr & " Union all"


            ' Same computation for vendors, from LFC1_H and LFC1_S, keyed by LFB1.AKONT and LIFNR.
            sStr = sStr & " select right(b.akont," & m_SAKLN & ")"
            sStr = sStr & " , b.lifnr"
            sStr = sStr & " ,sum(a.umsav)"
            For i = 1 To Me.BegPeriod - 1
                sStr = sStr & " + sum(c.UM" & i.ToString("00") & "S)"
                sStr = sStr & " - sum(a.UM" & i.ToString("00") & "H)"
            Next
            sStr = sStr & " ,0"
            sStr = sStr & " From (" & fn_TBName("lfc1_H", "a")
            sStr = sStr & " left join " & fn_TBName("LFB1", "b")
            sStr = sStr & " on a.mandt=b.mandt and a.lifnr=b.lifnr and a.bukrs=b.bukrs)"
            sStr = sStr & " left join " & fn_TBName("lfc1_S", "c")
            sStr = sStr & " on c.mandt=b.mandt and c.lifnr=b.lifnr and c.bukrs=b.bukrs"
            sStr = sStr & " where a.mandt='" & fn_SQLStr(m_MANDT) & "'"
            sStr = sStr & " and a.bukrs='" & fn_SQLStr(m_BUKRS) & "'"
            sStr = sStr & " and a.gjahr='" & CurYear & "'"
            sStr = sStr & " group by b.akont,b.lifnr"

            sStr = sStr & " Order By 1,2"

            ' This layout is written in one call, with append False.
            If Not Me.mExportClass.xExport_ToFile(Me.sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sStr, Me.TranPgr, False, iMaxProjectCount, "") Then Exit Function

            If Me.TranPgr.Stoped Then
                Exit Function
            End If
            TranPgr.AddStep()


        End If

        Return True
    End Function

    '获取总帐凭证
    Private Function OnTranGLVoucher() As Boolean
        ' For each period, reads the document headers over RFC into BKPF_nn.txt, then rereads them
        ' sorted through Jet. For each header it fetches the line items into BSEG_nn.txt and
        ' builds voucher rows col1..col14, handed to the export class in batches. An RFC failure,
        ' a cancel or a runtime error returns False.
        On Error GoTo L0

        Dim sdict, dict As Dictionary(Of String, Object)
        Dim rs As Object
        Dim wFile As StreamWriter
        Dim bl, icou, rowsv, totCount As Long
        Dim intfse As Integer
        Dim el As Long
        OnTranGLVoucher = False
        Dim mP8Client As CommLib.P8Client
        Dim strLog, mFileName, tmpstr As String
        Dim sSql As String = ""
        intfse = 0
        strLog = ""
        Dim sRFC_Exports, sRFC_Delimiter, sRFC_TableName_DATA, sRFC_TableName_FIELDS, sRFC_TableName_WHERE, ArrFD, sRFC_BIN As Object
        Dim sObj As Object = Nothing
        sRFC_BIN = Nothing
        rs = Nothing

        ' A separate Jet client on the same text-folder connection, used only to reread the header
        ' file.
        mP8Client = New CommLib.P8Client(eDataBaseType.eDB_TextCVS)
        mP8Client.ConnectionString = m_sConn
        For intfse = Me.BegPeriod To Me.EndPeriod
            dict = Nothing
            dict = New Dictionary(Of [String], [Object])
            ' SAP joins the OPTIONS lines into one WHERE text, so continuation lines start with
            ' and. BSTAT <> 'S' leaves those headers out, and MONAT takes the two-digit period,
            ' e.g. 03.
            dict("QUERY_TABLE") = "BKPF"
            dict("FIELDS") = "BUDAT|MONAT|BLART|BELNR|BKTXT|USNAM|MANDT|BUKRS|GJAHR|BSTAT"
            dict("OPTIONSCount") = 4
            dict("OPTIONS1") = "MANDT = '" & m_MANDT & "'"
            dict("OPTIONS2") = "and GJAHR = " & CurYear & ""
            dict("OPTIONS3") = "and BUKRS = '" & m_BUKRS & "' and BSTAT <> 'S' "
            dict("OPTIONS4") = "and MONAT = " & intfse.ToString("00") & ""

            ' For example, period 3 gives <mExportPath>\BKPF_03.txt, which Jet later opens as
            ' BKPF_03#txt.
            mFileName = mExportPath & "\" & dict("QUERY_TABLE") & "_" & intfse.ToString("00") & ".txt"

            ' Append mode: leftovers must already have been deleted in OnMyTranProc, or the header
            ' line would repeat.
            wFile = New StreamWriter(mFileName, True, System.Text.Encoding.Default)

            sRFC_Exports = RFC_READ_TABLE.Exports("QUERY_TABLE")
            sRFC_Delimiter = RFC_READ_TABLE.Exports("DELIMITER")
            sRFC_TableName_WHERE = RFC_READ_TABLE.Tables("OPTIONS")
            sRFC_TableName_DATA = RFC_READ_TABLE.Tables("DATA")
            sRFC_TableName_FIELDS = RFC_READ_TABLE.Tables("FIELDS")
            ' The function object is shared with xExportFile, so old FIELDS and OPTIONS rows are
            ' cleared first.
            sRFC_TableName_WHERE.rows.RemoveAll()
            sRFC_TableName_FIELDS.rows.RemoveAll()


            sRFC_Exports.Value = dict("QUERY_TABLE")
            sRFC_Delimiter.Value = "|"
            tmpstr = ""

            '导出字段信息
            ArrFD = Split(dict("FIELDS"), "|")
            ' FIELDS rows are numbered from 1. The same loop builds the quoted CSV header, e.g.
            ' "BUDAT","MONAT",...
            For bl = 1 To UBound(ArrFD) + 1
                sRFC_TableName_FIELDS.AppendRow()
                sRFC_TableName_FIELDS(bl, "FIELDNAME") = ArrFD(bl - 1)
                If tmpstr = "" Then
                    tmpstr = """" & ArrFD(bl - 1) & """"
                Else
                    tmpstr = tmpstr & ",""" & ArrFD(bl - 1) & """"
                End If

            Next

            wFile.WriteLine(tmpstr)
            '这是查询表信息，这部分是可变的

            For bl = 1 To dict("OPTIONSCount")
                sRFC_TableName_WHERE.AppendRow()
                sRFC_TableName_WHERE(bl, "TEXT") = dict("OPTIONS" & bl)
            Next

            icou = 0
            rowsv = 0
            ' One RFC call returns every matching header for the period.
            If RFC_READ_TABLE.Call Then
                If sRFC_TableName_DATA.rowcount > 0 Then
                    icou = icou + sRFC_TableName_DATA.rowcount
                    Me.TranPgr.SetTipText("正在导出" & dict("QUERY_TABLE") & "第" & intfse.ToString("00") & "期凭证主表" & icou)
                    For el = 1 To sRFC_TableName_DATA.rowcount
                        ' Test mode writes at most ten header rows.
                        If bTest And el > 10 Then Exit For
                        tmpstr = ""
                        ' Each DATA row is one |-delimited string; replacing | with "," and adding
                        ' outer quotes gives a CSV line, so a|b becomes "a","b".
                        tmpstr = """" & Replace((sRFC_TableName_DATA(el, 1)), "|", """,""") & """"
                        wFile.WriteLine(tmpstr)
                    Next
                End If
            Else
                ' On RFC failure the exception text is kept in strLog, and the method returns
                ' False without a message.
                strLog = RFC_READ_TABLE.Exception()
                wFile.Flush()
                wFile.Close()
                wFile = Nothing
                Exit Function
            End If

            sRFC_TableName_DATA.rows.RemoveAll()
            sRFC_TableName_WHERE.rows.RemoveAll()
            sRFC_TableName_FIELDS.rows.RemoveAll()
            sRFC_Exports = Nothing
            sRFC_Delimiter = Nothing
            sRFC_TableName_DATA = Nothing
            sRFC_TableName_FIELDS = Nothing
            sRFC_TableName_WHERE = Nothing
            ' The file must be closed before Jet reads it below.
            wFile.Flush()
            wFile.Close()
            wFile = Nothing

            ' Total header count, used only in the progress text.
            sSql = "select count(*) from BKPF_" & intfse.ToString("00") & "#txt"
            mP8Client.CommandText = sSql
            totCount = mP8Client.GetValue()

            sSql = "Select BUDAT,MONAT,BLART,BELNR,BKTXT,USNAM,MANDT,BUKRS,GJAHR,BSTAT"
            sSql = sSql & " From BKPF_" & intfse.ToString("00") & "#txt"
            ' Sorted by BUDAT, then BELNR; BELNR is reader column 3 and is used for each header
            ' below.
            sSql = sSql & " order by 1,4"
            mP8Client.CommandText = sSql
            rs = mP8Client.GetDataReader

            dict = Nothing
            dict = New Dictionary(Of [String], [Object])
            ' Line items: the first three OPTIONS lines stay fixed, and OPTIONS4 is set for each
            ' header.
            dict("QUERY_TABLE") = "BSEG"
            dict("FIELDS") = "MANDT|BUKRS|GJAHR|BELNR|HKONT|KUNNR|SGTXT|SHKZG|DMBTR"
            dict("OPTIONSCount") = 4
            dict("OPTIONS1") = "MANDT = '" & m_MANDT & "'"
            dict("OPTIONS2") = "and BUKRS = '" & m_BUKRS & "'"
            dict("OPTIONS3") = "and GJAHR = " & CurYear & ""

            mFileName = mExportPath & "\" & dict("QUERY_TABLE") & "_" & intfse.ToString("00") & ".txt"

            wFile = New StreamWriter(mFileName, True, System.Text.Encoding.Default)

            sRFC_Exports = RFC_READ_TABLE.Exports("QUERY_TABLE")
            sRFC_Delimiter = RFC_READ_TABLE.Exports("DELIMITER")
            sRFC_TableName_WHERE = RFC_READ_TABLE.Tables("OPTIONS")
            sRFC_TableName_DATA = RFC_READ_TABLE.Tables("DATA")
            sRFC_TableName_FIELDS = RFC_READ_TABLE.Tables("FIELDS")
            sRFC_TableName_WHERE.rows.RemoveAll()
            sRFC_TableName_FIELDS.rows.RemoveAll()

            sRFC_Exports.Value = dict("QUERY_TABLE")
            sRFC_Delimiter.Value = "|"
            tmpstr = ""

            '导出字段信息
            ArrFD = Split(dict("FIELDS"), "|")
            For bl = 1 To UBound(ArrFD) + 1
                sRFC_TableName_FIELDS.AppendRow()
                sRFC_TableName_FIELDS(bl, "FIELDNAME") = ArrFD(bl - 1)
                If tmpstr = "" Then
                    tmpstr = """" & ArrFD(bl - 1) & """"
                Else
                    tmpstr = tmpstr & ",""" & ArrFD(bl - 1) & """"
                End If
            Next

            wFile.WriteLine(tmpstr)

            sdict = Nothing
            sdict = New Dictionary(Of [String], [Object])
            sdict("rowCount") = 0
            icou = 0
            ' One RFC round trip per header document, in BUDAT/BELNR order.
            While rs.Read
                icou = icou + 1
                ' Test mode stops after ten headers.
                If bTest And icou > 10 Then Exit While

                ' Restricts BSEG to the current document number.
                dict("OPTIONS4") = "and BELNR = '" & Trim(rs(3).ToString) & "'"
                sRFC_TableName_WHERE.rows.RemoveAll()
                For bl = 1 To dict("OPTIONSCount")
                    sRFC_TableName_WHERE.AppendRow()
                    sRFC_TableName_WHERE(bl, "TEXT") = dict("OPTIONS" & bl)
                Next

                If RFC_READ_TABLE.Call Then
                    If sRFC_TableName_DATA.rowcount > 0 Then
                        rowsv = rowsv + sRFC_TableName_DATA.rowcount

                        Me.TranPgr.SetTipText("正在查询第" & intfse.ToString("00") & "期数据..." & vbCrLf & "凭证" & icou & "/" & totCount & " 分录数" & rowsv)
                        For el = 1 To sRFC_TableName_DATA.rowcount
                            tmpstr = ""
                            tmpstr = """" & Replace((sRFC_TableName_DATA(el, 1)), "|", """,""") & """"
                            wFile.WriteLine(tmpstr)

                            ' Positions follow the BSEG FIELDS list: 4 HKONT, 5 KUNNR, 6 SGTXT, 7
                            ' SHKZG, 8 DMBTR.
                            ArrFD = Split(sRFC_TableName_DATA(el, 1), "|")
                            sdict("rowCount") += 1
                            sdict("row" & sdict("rowCount") & "col1") = "" '总帐科目
                            sdict("row" & sdict("rowCount") & "col2") = Trim(rs(rs.GetOrdinal("BUDAT")).ToString)
                            sdict("row" & sdict("rowCount") & "col3") = Trim(rs(rs.GetOrdinal("MONAT")).ToString)
                            sdict("row" & sdict("rowCount") & "col4") = Trim(rs(rs.GetOrdinal("BLART")).ToString)
                            sdict("row" & sdict("rowCount") & "col5") = Trim(rs(rs.GetOrdinal("BELNR")).ToString)
                            sdict("row" & sdict("rowCount") & "col6") = "0"
                            ' The item account is cut to the rightmost m_SAKLN characters, like
                            ' every other account code.
                            sdict("row" & sdict("rowCount") & "col7") = Strings.Right(Trim(ArrFD(4)), m_SAKLN) '明细科目
                            sdict("row" & sdict("rowCount") & "col8") = Trim(ArrFD(5))
                            ' The description joins the header text and the item text with a
                            ' space.
                            sdict("row" & sdict("rowCount") & "col9") = Trim(rs(rs.GetOrdinal("BKTXT")).ToString) & " " & Trim(ArrFD(6))
                            ' SHKZG S puts DMBTR in the debit column col10 and H puts it in the
                            ' credit column col11; the other column gets 0. For example, S with
                            ' 150.00 gives col10 150.00 and col11 0.
                            sdict("row" & sdict("rowCount") & "col10") = IIf(Trim(ArrFD(7)) = "S", Trim(ArrFD(8)), "0")
                            sdict("row" & sdict("rowCount") & "col11") = IIf(Trim(ArrFD(7)) = "H", Trim(ArrFD(8)), "0")
                            sdict("row" & sdict("rowCount") & "col12") = "0"
                            sdict("row" & sdict("rowCount") & "col13") = "0"
                            sdict("row" & sdict("rowCount") & "col14") = ""
                        Next
                    End If
                Else
                    strLog = RFC_READ_TABLE.Exception()
                    CommLib.ModPub.MsgBox(strLog, MsgBoxStyle.OkOnly, "")
                    wFile.Flush()
                    wFile.Close()
                    wFile = Nothing
                    Exit Function
                End If

                sRFC_TableName_DATA.rows.RemoveAll()

                System.Windows.Forms.Application.DoEvents()
                ' On cancel the reader and the file are closed and the function returns False;
                ' lines collected since the last batch are not handed on.
                If Me.TranPgr.Stoped Then
                    rs.Close()
                    rs = Nothing
                    sRFC_TableName_WHERE.rows.RemoveAll()
                    sRFC_TableName_FIELDS.rows.RemoveAll()
                    sRFC_TableName_DATA = Nothing
                    sRFC_TableName_FIELDS = Nothing
                    sRFC_TableName_WHERE = Nothing
                    wFile.Flush()
                    wFile.Close()
                    wFile = Nothing
                    Exit Function
                End If

                ' Checked after each header, so a batch can exceed 5000 lines by one document's
                ' items.
                If sdict("rowCount") >= 5000 Then
                    If Not Me.mExportClass.xExport_ToFile2(Me.sExportPath, eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sdict, Me.TranPgr, True, iMaxProjectCount, "") Then
                        Exit Function
                    End If
                    sdict = Nothing
                    sdict = New Dictionary(Of [String], [Object])
                    sdict("rowCount") = 0
                End If
            End While
            rs.Close()
            rs = Nothing
            sRFC_TableName_WHERE.rows.RemoveAll()
            sRFC_TableName_FIELDS.rows.RemoveAll()
            sRFC_TableName_DATA = Nothing
            sRFC_TableName_FIELDS = Nothing
            sRFC_TableName_WHERE = Nothing
            wFile.Flush()
            wFile.Close()
            wFile = Nothing

            ' Remaining lines of the period are handed on after the reader loop.
            If sdict("rowCount") > 0 Then
                If Not Me.mExportClass.xExport_ToFile2(Me.sExportPath, eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sdict, Me.TranPgr, True, iMaxProjectCount, "") Then
                    Exit Function
                End If
                sdict = Nothing
                sdict = New Dictionary(Of [String], [Object])
                sdict("rowCount") = 0
            End If

            If Me.TranPgr.Stoped Then
                sRFC_TableName_WHERE.rows.RemoveAll()
                sRFC_TableName_FIELDS.rows.RemoveAll()
                sRFC_TableName_DATA = Nothing
                sRFC_TableName_FIELDS = Nothing
                sRFC_TableName_WHERE = Nothing
                wFile.Flush()
                wFile.Close()
                wFile = Nothing
                Exit Function
            End If
        Next

        ' Progress advances once for all periods together.
        TranPgr.AddStep()
        Return True
L0:

        ' Error path: clears the shared DATA table and closes the open file before showing the
        ' message; returns False.
        If Not sRFC_TableName_DATA Is Nothing Then sRFC_TableName_DATA.rows.RemoveAll()
        If Not wFile Is Nothing Then
            wFile.Flush()
            wFile.Close()
        End If
        wFile = Nothing
        strLog = Err.Description
        CommLib.ModPub.MsgBox(strLog, MsgBoxStyle.OkOnly, "")
        Exit Function

    End Function
#Region "RFC函数"
    ''' <summary>
    ''' 给TableName加上#txt后缀再与别名组合起来
    ''' </summary>
    ''' <param name="sTableName"></param>
    ''' <param name="sAliasName"></param>
    ''' <returns>取XML中数据的表名</returns>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Jet's text driver names the file T001.txt as table T001#TXT; with an alias the result
        ' is, for example, KNA1#TXT a.
        sTableName = Trim(sTableName)
        fn_TBName = sTableName & "#TXT"
        If Not sAliasName = "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' 转义SQL字符串中的单引号
    ''' </summary>
    Private Function fn_SQLStr(ByVal sValue As String) As String
        ' For example, O'Neil becomes O''Neil, so the value stays one SQL literal.
        Return Replace(sValue, "'", "''")
    End Function


    ''' <summary>
    ''' True when the user's list of export file types contains this type; Val turns the enum into
    ''' its number for the comparison.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Returns the entry names in sPath joined by |, skipping . and ..; a folder holding T000.txt
    ''' and T001.txt gives T000.txt|T001.txt. An empty path or folder gives "". The Directory
    ''' attribute makes Dir list subfolders as well as files.
    ''' </summary>
    Private Function xGetFolderName(ByVal sPath As String) As String
        Dim sTmp As String
        Dim sPathName As String
        xGetFolderName = ""
        If sPath = "" Then Exit Function
        sTmp = ""
        ' Adds the trailing backslash so Dir lists the folder's contents instead of matching the
        ' folder itself.
        If sPath.Substring(sPath.Length - 1, 1) <> "\" Then
            sPath = sPath & "\"
        End If
        sPathName = Dir(sPath, FileAttribute.Directory)
        Do While Not sPathName = ""
            If Not sPathName = "." And Not sPathName = ".." Then
                If sTmp = "" Then
                    sTmp = sPathName
                Else
                    sTmp = sTmp & "|" & sPathName
                End If
            End If
            sPathName = Dir()
        Loop
        If Not sTmp = "" Then xGetFolderName = sTmp

    End Function

    ''' <summary>
    ''' Reads one SAP table over RFC_READ_TABLE, using a fresh function object bound to oConn, with
    ''' optional FIELDS (vField) and OPTIONS (vWhere) arrays. When rows come back, v receives the
    ''' DATA table's Data array and the row count is returned; callers read it as v(row, 1) from row
    ''' 1. Otherwise v is left as passed and 0 comes back, with the reason in sErr.
    ''' </summary>
    Private Function xGetRfcVar(ByRef v As Object, ByVal oConn As Object, ByVal sTableName As String, ByRef sErr As String, ByRef iUnCode As Long, Optional ByVal vWhere As Object = Nothing, Optional ByVal vField As Object = Nothing) As Long

        On Error GoTo L0

        Dim funob As Object
        Dim intFs As Integer
        Dim RFC_READ_TABLE, sRFC_Exports, sRFC_Delimiter, sRFC_TableName_WHERE, sRFC_TableName_DATA, sRFC_TableName_FIELDS As Object

        xGetRfcVar = 0
        If sTableName = "" Then Exit Function
        ' 0 chooses the non-Unicode class and anything else the Unicode one, as in OnLoadOrg.
        If iUnCode = 0 Then
            funob = CreateObject("Sap.Functions")
        Else
            funob = CreateObject("Sap.Functions.unicode")
        End If

        funob.Connection = oConn

        RFC_READ_TABLE = funob.Add("RFC_READ_TABLE")

        sRFC_Exports = RFC_READ_TABLE.Exports("QUERY_TABLE")
        sRFC_Delimiter = RFC_READ_TABLE.Exports("DELIMITER")
        sRFC_TableName_WHERE = RFC_READ_TABLE.Tables("OPTIONS")
        sRFC_TableName_DATA = RFC_READ_TABLE.Tables("DATA")
        sRFC_TableName_FIELDS = RFC_READ_TABLE.Tables("FIELDS")


        sRFC_Exports.Value = sTableName
        sRFC_Delimiter.Value = "|"

        '导出字段信息
        If Not TypeName(vField) = "Nothing" And Not TypeName(vField) = "Empty" Then
            For intFs = 1 To UBound(vField) + 1
                sRFC_TableName_FIELDS.AppendRow()
                sRFC_TableName_FIELDS(intFs, "FIELDNAME") = vField(intFs - 1)
            Next
        End If


        '导出查询信息

        If Not TypeName(vWhere) = "Nothing" And Not TypeName(vWhere) = "Empty" Then
            For intFs = 1 To UBound(vWhere) + 1
                sRFC_TableName_WHERE.AppendRow()
                sRFC_TableName_WHERE(intFs, "TEXT") = vWhere(intFs - 1)
            Next
        End If

        ' Call returns False on RFC failure, and Exception() then holds the text.
        If RFC_READ_TABLE.Call Then

            If sRFC_TableName_DATA.rowcount > 0 Then
                ReDim v(sRFC_TableName_DATA.rowcount)
                v = sRFC_TableName_DATA.Data
                Return sRFC_TableName_DATA.rowcount

            End If

        Else
            sErr = RFC_READ_TABLE.Exception()
        End If
        Exit Function
L0:
        sErr = Err.Description
        Exit Function
    End Function
#End Region


#Region "创建三个表"
    ''' <summary>
    ''' Lists the sixteen tables dumped in RFC mode, one per row of vObject: output name, field
    ''' names separated by three spaces, and OPTIONS lines for the given client, company and year.
    ''' The parameters shadow the fields of the same names, so the values come from the caller. R3
    ''' mode dumps GLT0 filtered on BUKRS, otherwise FAGLFLEXT on RBUKRS.
    ''' </summary>
    Private Function xCreateTableObject(ByVal m_MANDT As String, ByVal m_BUKRS As String, ByVal m_SPRAS As String, ByVal iYear As Long, ByVal iBegPeriod As Long, ByVal iEndPeriod As Long, ByVal bIsR3 As Boolean)
        Dim i As Integer = 0
        Dim wherestr As Object = Nothing

        ' Rows 0..15 are all filled below; OnMyTranProc loops to the first dimension's upper
        ' bound, 15.
        ReDim vObject(15, 2)
        i = 0
        If bIsR3 Then
            wherestr = New Object(1) {}
            wherestr(0) = "BUKRS = '" & m_BUKRS & "'"
            ' The second OPTIONS line starts with and because SAP joins the lines into one WHERE
            ' text.
            wherestr(1) = "and RCLNT = '" & m_MANDT & "' and RYEAR = '" & iYear & "'"
            vObject(i, 0) = "GLT0"
            vObject(i, 1) = "RACCT   HSLVT   RCLNT   BUKRS   RRCTY   RYEAR   RLDNR   HSL01   HSL02"
            vObject(i, 1) = vObject(i, 1) & "   HSL03   HSL04   HSL05   HSL06   HSL07   HSL08"
            vObject(i, 1) = vObject(i, 1) & "   HSL09   HSL10   HSL11   HSL12   HSL13   HSL14   HSL15   HSL16"
            vObject(i, 2) = wherestr

        Else
            wherestr = New Object(1) {}
            wherestr(0) = "RBUKRS = '" & m_BUKRS & "'"
            wherestr(1) = "and RCLNT = '" & m_MANDT & "' and RYEAR = '" & iYear & "'"
            vObject(i, 0) = "FAGLFLEXT"
            vObject(i, 1) = "RCLNT   RBUKRS   RRCTY   RYEAR   RACCT   HSLVT   HSL01   HSL02"
            vObject(i, 1) = vObject(i, 1) & "   HSL03   HSL04   HSL05   HSL06   HSL07   HSL08"
            vObject(i, 1) = vObject(i, 1) & "   HSL09   HSL10   HSL11   HSL12   HSL13   HSL14   HSL15   HSL16"
            vObject(i, 2) = wherestr
        End If

        '客户档案表
        wherestr = New Object(0) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"

        vObject(i, 0) = "KNA1"
        vObject(i, 1) = "MANDT   KUNNR   NAME1"
        vObject(i, 2) = wherestr

        wherestr = New Object(1) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and BUKRS = '" & m_BUKRS & "'"
        vObject(i, 0) = "KNB1"
        vObject(i, 1) = "MANDT   KUNNR   BUKRS   AKONT"
        vObject(i, 2) = wherestr
        '客户档案表结束

        '客户表期初开始
        wherestr = New Object(2) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and GJAHR = " & iYear & ""
        wherestr(2) = "and BUKRS = '" & m_BUKRS & "'"

        ' KNC1's debit (S) and credit (H) monthly columns go to two files, KNC1_S and KNC1_H,
        ' which the balance query joins back together.
        vObject(i, 0) = "KNC1_S"
        vObject(i, 1) = "MANDT   KUNNR   BUKRS   GJAHR   UMSAV   UM01S"
        vObject(i, 1) = vObject(i, 1) & "   UM02S   UM03S   UM04S   UM05S   UM06S   UM07S"
        vObject(i, 1) = vObject(i, 1) & "   UM08S   UM09S   UM10S   UM11S   UM12S   UM13S"
        vObject(i, 1) = vObject(i, 1) & "   UM14S   UM15S   UM16S"
        vObject(i, 2) = wherestr

        wherestr = New Object(2) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and GJAHR = " & iYear & ""
        wherestr(2) = "and BUKRS = '" & m_BUKRS & "'"

        vObject(i, 0) = "KNC1_H"
        vObject(i, 1) = "MANDT   KUNNR   BUKRS   GJAHR   UMSAV   UM01H"
        vObject(i, 1) = vObject(i, 1) & "   UM02H   UM03H   UM04H   UM05H   UM06H   UM07H"
        vObject(i, 1) = vObject(i, 1) & "   UM08H   UM09H   UM10H   UM11H   UM12H   UM13H"
        vObject(i, 1) = vObject(i, 1) & "   UM14H   UM15H   UM16H"
        vObject(i, 2) = wherestr

        '客户表期初结束


        wherestr = New Object(0) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"

        vObject(i, 0) = "LFA1"
        vObject(i, 1) = "MANDT   NAME1   LIFNR"
        vObject(i, 2) = wherestr

        wherestr = New Object(1) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and BUKRS = '" & m_BUKRS & "'"
        vObject(i, 0) = "LFB1"
        vObject(i, 1) = "MANDT   BUKRS   LIFNR   AKONT"
        vObject(i, 2) = wherestr

        wherestr = New Object(2) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and GJAHR = " & iYear & ""
        wherestr(2) = "and BUKRS = '" & m_BUKRS & "'"

        vObject(i, 0) = "LFC1_H"
        vObject(i, 1) = "MANDT   BUKRS   LIFNR   GJAHR   UMSAV   UM01H"
        vObject(i, 1) = vObject(i, 1) & "   UM02H   UM03H   UM04H   UM05H   UM06H   UM07H"
        vObject(i, 1) = vObject(i, 1) & "   UM08H   UM09H   UM10H   UM11H   UM12H   UM13H"
        vObject(i, 1) = vObject(i, 1) & "   UM14H   UM15H   UM16H"
        vObject(i, 2) = wherestr

        wherestr = New Object(2) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and GJAHR = " & iYear & ""
        wherestr(2) = "and BUKRS = '" & m_BUKRS & "'"

        vObject(i, 0) = "LFC1_S"
        vObject(i, 1) = "MANDT   BUKRS   LIFNR   GJAHR   UMSAV   UM01S"
        vObject(i, 1) = vObject(i, 1) & "   UM02S   UM03S   UM04S   UM05S   UM06S   UM07S"
        vObject(i, 1) = vObject(i, 1) & "   UM08S   UM09S   UM10S   UM11S   UM12S   UM13S"
        vObject(i, 1) = vObject(i, 1) & "   UM14S   UM15S   UM16S"
        vObject(i, 2) = wherestr


        '科目表连表查询条件
        wherestr = New Object(0) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"

        vObject(i, 0) = "SKA1"
        vObject(i, 1) = "MANDT   KTOPL   SAKNR   XBILK   GVTYP"
        vObject(i, 2) = wherestr

        wherestr = New Object(1) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        ' Only texts in the chosen language are dumped, so OnTranAccount's join sees only that
        ' language.
        wherestr(1) = "and SPRAS = '" & m_SPRAS & "'"

        vObject(i, 0) = "SKAT"
        vObject(i, 1) = "MANDT   KTOPL   SPRAS   SAKNR   TXT50"
        vObject(i, 2) = wherestr

        '科目表连表增加公司代码信息连接2006.12.6
        wherestr = New Object(1) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        wherestr(1) = "and BUKRS = '" & m_BUKRS & "'"

        vObject(i, 0) = "SKB1"
        vObject(i, 1) = "MANDT   BUKRS   SAKNR   MITKZ"
        vObject(i, 2) = wherestr


        '增加T000-SAP集团公司信息表
        wherestr = New Object(0) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        vObject(i, 0) = "T000"
        vObject(i, 1) = "MANDT   MTEXT"
        vObject(i, 2) = wherestr

        wherestr = New Object(0) {}
        i = i + 1
        ' T001 is filtered on company only, not on client.
        wherestr(0) = "BUKRS = '" & m_BUKRS & "'"
        vObject(i, 0) = "T001"
        vObject(i, 1) = "MANDT   BUKRS   BUTXT   KTOPL   SPRAS"
        vObject(i, 2) = wherestr

        i = i + 1
        vObject(i, 0) = "T002"
        vObject(i, 1) = "SPRAS   LAISO"
        ' No OPTIONS, so T002 is read whole.
        vObject(i, 2) = Nothing

        wherestr = New Object(0) {}
        i = i + 1
        wherestr(0) = "MANDT = '" & m_MANDT & "'"
        vObject(i, 0) = "T004"
        vObject(i, 1) = "MANDT   KTOPL   SAKLN"
        vObject(i, 2) = wherestr


        xCreateTableObject = vObject
    End Function

#End Region

#Region "导出SAP数据文件"
    ''' <summary>
    ''' Dumps one SAP table through the shared RFC_READ_TABLE object to a CSV text file: a quoted
    ''' header line from vField, then one quoted line per DATA row. Returns the row count, or 0 on
    ''' an RFC failure (text in sErr) or a runtime error (shown in a message). The file opens in
    ''' append mode, so callers clear old dumps first.
    ''' </summary>
    Public Function xExportFile(ByVal sFile As String, ByVal RFC_READ_TABLE As Object, ByVal sTableName As String, ByRef sErr As String, ByVal pAvi As SysProg.AsyncHelper, Optional ByVal vWhere As Object = Nothing, Optional ByVal vField As Object = Nothing, Optional ByVal iType As Long = 99) As Long
        Dim reccount As Long

        On Error GoTo L0

        sErr = ""

        Dim wFile As StreamWriter

        Dim i As Long
        Dim intFs As Long
        Dim sRFC_Exports, sRFC_Delimiter, sRFC_TableName_WHERE, sRFC_TableName_DATA, sRFC_TableName_FIELDS As Object

        xExportFile = 0

        If sTableName = "" Then Exit Function

        wFile = New StreamWriter(sFile, True, System.Text.Encoding.Default)


        sRFC_Exports = RFC_READ_TABLE.Exports("QUERY_TABLE")
        sRFC_Delimiter = RFC_READ_TABLE.Exports("DELIMITER")
        sRFC_TableName_WHERE = RFC_READ_TABLE.Tables("OPTIONS")
        sRFC_TableName_DATA = RFC_READ_TABLE.Tables("DATA")
        sRFC_TableName_FIELDS = RFC_READ_TABLE.Tables("FIELDS")

        ' Clears rows left by the previous table; DATA rows are cleared after the call instead.
        sRFC_TableName_WHERE.rows.RemoveAll()
        sRFC_TableName_FIELDS.rows.RemoveAll()

        sRFC_Exports.Value = sTableName
        sRFC_Delimiter.Value = "|"

        Dim intFe As Long
        Dim vitem As String

        '导出字段信息
        If Not TypeName(vField) = "Nothing" And Not TypeName("vField") = "Empty" Then
            intFe = UBound(vField)

            vitem = ""
            For intFs = 1 To UBound(vField) + 1
                sRFC_TableName_FIELDS.AppendRow()
                sRFC_TableName_FIELDS(intFs, "FIELDNAME") = vField(intFs - 1)
                If vitem = "" Then
                    vitem = """" & vField(intFs - 1) & """"
                Else
                    vitem = vitem & ",""" & vField(intFs - 1) & """"
                End If

            Next

            ' This header line is what lets Jet's HDR=Yes name the columns in later queries.
            wFile.WriteLine(vitem)
        End If

        '导出查询信息
        If Not TypeName(vWhere) = "Nothing" And Not TypeName("vWhere") = "Empty" Then
            For intFs = 1 To UBound(vWhere) + 1
                sRFC_TableName_WHERE.AppendRow()
                sRFC_TableName_WHERE(intFs, "TEXT") = vWhere(intFs - 1)
            Next
        End If
        If RFC_READ_TABLE.Call Then
            If sRFC_TableName_DATA.rowcount > 0 Then
                pAvi.SetTipText("正在导出" & sTableName & "数据" & sRFC_TableName_DATA.rowcount)
                reccount = sRFC_TableName_DATA.rowcount
                For i = 1 To sRFC_TableName_DATA.rowcount
                    vitem = ""
                    ' For example, the DATA row 100|1000|X is written as "100","1000","X".
                    vitem = """" & Replace((sRFC_TableName_DATA(i, 1)), "|", """,""") & """"
                    wFile.WriteLine(vitem)
                Next
            End If
        Else
            sErr = RFC_READ_TABLE.Exception()

            wFile.Flush()
            wFile.Close()
            wFile = Nothing
            ' Returns 0, since the result has only been set to 0 so far.
            Return xExportFile
        End If

        sRFC_TableName_DATA.rows.RemoveAll()
        ' reccount stays 0 when the table returned no rows, in which case only the header line is
        ' written.
        xExportFile = reccount

        wFile.Flush()
        wFile.Close()
        wFile = Nothing
        Exit Function
L0:

        If Not sRFC_TableName_DATA Is Nothing Then sRFC_TableName_DATA.rows.RemoveAll()
        If Not wFile Is Nothing Then
            wFile.Flush()
            wFile.Close()
        End If
        wFile = Nothing
        sErr = Err.Description
        CommLib.ModPub.MsgBox(sErr, MsgBoxStyle.OkOnly, "")
        ' Returns 0, because the count is stored only after a full, error-free pass.
        Return xExportFile
    End Function
#End Region

End Class
