' A form for choosing a database type and driver, editing a connection string, test-opening it,
' and storing it in a shared configuration DataSet under the 数据链接 section, keyed by the type's
' display name. Load shares the DataSet with ModPub.ConfigData, fills both combo boxes through
' initCob, then reads the saved entry for the selected type. Changing the type reloads that type's
' saved string and rebuilds the driver list through OnInitDriverType. Picking the OleDb drivers
' writes a placeholder template, and btnTest refuses to test that until its braces are replaced.
' Double-clicking the text box opens the COM data link dialog to build or edit the string.
Imports CommLib
Imports CommLib.DBExpand
Public Class frmConn

    ''' <summary>
    ''' Settings DataSet read and written by every handler. It is either supplied by the caller or
    ''' taken from ModPub.ConfigData at Load. When it is Nothing, reads are skipped but the write
    ''' calls still receive Nothing.
    ''' </summary>
    Public m_ConfigData As DataSet
    ''' <summary>
    ''' Type to preselect at Load, so the caller must set it before the form loads. A value missing
    ''' from initCob's list falls back to index 0.
    ''' </summary>
    Public m_selectDb As eDataBaseType = eDataBaseType.eDB_SQLServer
    Dim m_clsComm As New clsComm
    Private Sub frmConn_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A global configuration takes precedence. Otherwise this form's own DataSet becomes the
        ' global one, so later code sees the same object.
        If IsNothing(ModPub.ConfigData) = False Then
            m_ConfigData = ModPub.ConfigData
        Else
            ModPub.ConfigData = m_ConfigData
        End If
        clsFormExpand.setFormBackgroundImage(Me)
        clsFormExpand.setAppIcon(Me)
        ' Must run before SelectedValue is assigned, because selecting by value needs the bound
        ' table with its ValueMember.
        initCob()
        ' If m_selectDb is not one of the listed types, Text stays empty and the first entry,
        ' SQL Server, is used. The table's value column hands back the type as Integer (Mono), so
        ' the type is looked up by its number.
        cobDataBase.SelectedValue = CInt(m_selectDb)
        If cobDataBase.Text = "" Then
            cobDataBase.SelectedIndex = 0
        End If
        If IsNothing(m_ConfigData) = False Then
            ' The lookup key is cobDataBase.Text, the display name from xGetDatabaseTypeName, not
            ' the enum number.
            xReadSystemProFileWithComment(m_ConfigData, "数据链接", cobDataBase.Text, txtConn.Text, cobLinkType.Text)
        End If
    End Sub
    ''' <summary>
    ''' Row order decides the fallback selection: index 0 is SQL Server.
    ''' </summary>
    Private Sub initCob()
        ' The value column is typed as eDataBaseType so that SelectedValue can be compared
        ' directly with enum members in the handlers.
        Dim MyTable As New DataTable("db")
        Dim MyRow As DataRow
        MyTable.Columns.Add("name")
        MyTable.Columns.Add("value", GetType(eDataBaseType))

        ' Sixteen types are added one row each, and the order of addition is the order shown in
        ' the list.
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_SQLServer)
        MyRow("value") = eDataBaseType.eDB_SQLServer
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_Access)
        MyRow("value") = eDataBaseType.eDB_Access
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_SQLLite)
        MyRow("value") = eDataBaseType.eDB_SQLLite
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_Informix)
        MyRow("value") = eDataBaseType.eDB_Informix
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_DB2)
        MyRow("value") = eDataBaseType.eDB_DB2
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_InterBase)
        MyRow("value") = eDataBaseType.eDB_InterBase
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_DM)
        MyRow("value") = eDataBaseType.eDB_DM
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_MySQL)
        MyRow("value") = eDataBaseType.eDB_MySQL
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_Sybase)
        MyRow("value") = eDataBaseType.eDB_Sybase
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_Oracle)
        MyRow("value") = eDataBaseType.eDB_Oracle
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_DBaseIII)
        MyRow("value") = eDataBaseType.eDB_DBaseIII
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_TextCVS)
        MyRow("value") = eDataBaseType.eDB_TextCVS
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_Excel)
        MyRow("value") = eDataBaseType.eDB_Excel
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_Paradox)
        MyRow("value") = eDataBaseType.eDB_Paradox
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_FoxProv)
        MyRow("value") = eDataBaseType.eDB_FoxProv
        MyTable.Rows.Add(MyRow)
        MyRow = MyTable.NewRow()
        MyRow("name") = xGetDatabaseTypeName(eDataBaseType.eDB_ODBC_Drv)
        MyRow("value") = eDataBaseType.eDB_ODBC_Drv
        MyTable.Rows.Add(MyRow)
        ' DataSource is bound before DisplayMember and ValueMember, so selection events raised
        ' during binding see a DataRowView; OnInitDriverType guards against that.
        cobDataBase.DataSource = MyTable
        cobDataBase.DisplayMember = "name"
        cobDataBase.ValueMember = "value"
        cobDataBase.SelectedIndex = 0

        ' These two entries mirror the default branch of OnInitDriverType, with index 1 ("ADO")
        ' preselected.
        cobLinkType.Items.Add("ADO.NET")
        cobLinkType.Items.Add("ADO")
        cobLinkType.SelectedIndex = 1
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        ' The current boxes are written to the configuration before any check, so even a rejected
        ' or failed test stores what was typed.
        xSetSystemProFile(m_ConfigData, "数据链接", cobDataBase.Text, txtConn.Text, cobLinkType.Text)
        Try


            ' An empty string is rejected before a P8Client is built.
            If txtConn.Text = "" Then
                ModPub.MsgBox("连接字符串不能为空！", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' A string holding both '{' and '}' anywhere is treated as an unfilled template and is
            ' not tested. The message shows the placeholders from
            ' cobLinkType_SelectedIndexChanged's template with an example substitution.
            If txtConn.Text.Contains("{") = True AndAlso txtConn.Text.Contains("}") = True Then
                Dim strInfo As String
                strInfo = "请在测试前将关键字根据实际情况替换！" & vbNewLine
                strInfo = strInfo & "如下代码需要替换 User ID={UID};Password={PWD};{SRV} {PORT} {INSTANCE} " & vbNewLine
                strInfo = strInfo & "{UID}是数据库的用户名，{PWD}该用户对应的密码，{SRV}是数据库服务器，{PORT}是数据库的端口号，{INSTANCE}是数据库的SID" & vbNewLine
                strInfo = strInfo & "若用户名为system密码为123456，数据库服务器ip是192.168.0.1，数据库的端口号是1521，数据库的SID为orcl" & vbNewLine
                strInfo = strInfo & "则可以做如下修改：User ID=system;Password=123456;"
                strInfo = strInfo & " Data Source=(DESCRIPTION = (ADDRESS_LIST = (ADDRESS = (PROTOCOL = TCP)(HOST=192.168.0.18) (PORT=1521)))(CONNECT_DATA=(SID=orcl)))"
                ModPub.MsgBox(strInfo, MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' The driver choice does not change how P8Client is built; it only matters in the
            ' Select Case below, where Oracle's string may be converted.
            Dim cnnTemp As P8Client
            If cobLinkType.SelectedIndex = 0 Then
                cnnTemp = New P8Client(cobDataBase.SelectedValue)
            Else
                cnnTemp = New P8Client(cobDataBase.SelectedValue)
            End If

            ' SelectedValue comes from the typed value column, so it compares directly with enum
            ' members. eDB_SQLLite is always converted from the trimmed text, whatever driver is
            ' chosen.
            Select Case cobDataBase.SelectedValue
                Case eDataBaseType.eDB_SQLLite
                    cnnTemp.P8Connection.ConnectionString = xCnnStrToOdbc(Trim(txtConn.Text))
                ' Oracle reaches this case only when the driver text, upper-cased, is "ADO.NET
                ' ODBC". Otherwise the case value is -1, which no list entry matches, so Oracle
                ' falls through to Case Else and keeps its string unchanged.
                Case If(UCase(cobLinkType.Text) = "ADO.NET ODBC", eDataBaseType.eDB_Oracle, CType(-1, eDataBaseType))
                    '-newLInk类型要转换成ODBC的连接字符串格式

                    cnnTemp.P8Connection.ConnectionString = xCnnStrToOdbc(Trim(txtConn.Text))
                Case Else
                    cnnTemp.P8Connection.ConnectionString = txtConn.Text
            End Select
            ' Opening and immediately closing is the whole test. Any exception lands in the Catch,
            ' which shows ex.ToString with its stack trace.
            cnnTemp.P8Connection.Open()
            cnnTemp.P8Connection.Close()
            ModPub.MsgBox("测试成功 ！", MsgBoxStyle.Information)
        Catch ex As Exception
            ModPub.MsgBox("测试失败 ！" & ex.ToString, MsgBoxStyle.Information)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Empty Text means no row or no driver is selected, so nothing is written.
        If cobDataBase.Text = "" Then
            ModPub.MsgBox("请选择数据库类型！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If cobLinkType.Text = "" Then
            ModPub.MsgBox("请选择驱动类型！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' The same section and display-name key as Load and the type change, so a saved string
        ' reappears when that type is selected again.
        If (xSetSystemProFile(m_ConfigData, "数据链接", cobDataBase.Text, txtConn.Text, cobLinkType.Text)) Then
            ModPub.MsgBox("保存数据成功!", MsgBoxStyle.Information, "系统提示")
        Else
            ModPub.MsgBox("保存数据失败!", MsgBoxStyle.Critical, "系统提示")
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub txtConn_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConn.DoubleClick
        ' Index 0 is "ADO.NET" in the default driver list but "ADO" for Oracle. The data link
        ' dialog is skipped for whichever driver is first, and always for informix.
        If (cobLinkType.SelectedIndex = 0) Then Exit Sub
        ' eDB_Informix strings come from the driver templates instead.
        If (cobDataBase.SelectedValue = eDataBaseType.eDB_Informix) Then Exit Sub

        Try
            ' Created late-bound through COM; if the component is missing or the call fails, the
            ' Catch shows the message and the text box is unchanged.
            Dim DataLink As Object = CreateObject("DataLinks")
            Dim objConn As Object
            If txtConn.Text = "" Then
                ' A cancelled dialog returns Nothing, which leaves the box as it was.
                objConn = DataLink.PromptNew
                If IsNothing(objConn) = False Then
                    txtConn.Text = objConn.ConnectionString
                End If
            Else
                ' The current string is wrapped in an ADODB.Connection so that PromptEdit can
                ' prefill it. The box is updated only when PromptEdit returns True.
                objConn = CreateObject("ADODB.Connection")
                objConn.ConnectionString = txtConn.Text
                If DataLink.PromptEdit(objConn) Then
                    txtConn.Text = objConn.ConnectionString
                End If
            End If
        Catch ex As System.Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    Private Sub cobDataBase_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobDataBase.SelectedIndexChanged
        ' The box is cleared first so that a type with no saved entry shows an empty string.
        ' OnInitDriverType then resets the driver list. For informix this selects "OracleOleDb",
        ' which fills in the template; a saved string is applied after it.
        txtConn.Text = ""
        Dim strConn As String = ""
        If IsNothing(m_ConfigData) = False Then
            ' Read before OnInitDriverType, because the driver reset can write a template into
            ' txtConn.
            strConn = xReadSystemProFile(m_ConfigData, "数据链接", cobDataBase.Text)
        End If
        OnInitDriverType()
        If (strConn <> "") Then txtConn.Text = strConn
    End Sub
    Private Sub OnInitDriverType()
        ' While initCob binds the DataSource, SelectedIndexChanged fires before ValueMember is
        ' set, so SelectedValue is still a DataRowView; comparing it to an enum here would throw.
        ' With no row selected (a type not in the list) SelectedValue is Nothing; Load then picks the
        ' first entry.
        If IsNothing(cobDataBase.SelectedValue) OrElse cobDataBase.SelectedValue.GetType Is GetType(DataRowView) Then Exit Sub
        ' Each branch clears and refills the list. Setting SelectedIndex then raises
        ' cobLinkType_SelectedIndexChanged, which writes a template only for the two OleDb
        ' entries.
        If (cobDataBase.SelectedValue = eDataBaseType.eDB_Informix) Then
            cobLinkType.Items.Clear()
            cobLinkType.Items.Add("OracleOleDb")
            cobLinkType.Items.Add("MSOleDb")
            cobLinkType.SelectedIndex = 0
            lblLinkType.Visible = True
            cobLinkType.Visible = True
        ElseIf (cobDataBase.SelectedValue = eDataBaseType.eDB_Oracle) Then
            cobLinkType.Items.Clear()
            cobLinkType.Items.Add("ADO")
            cobLinkType.Items.Add("ADO.NET Odbc")
            cobLinkType.Items.Add("ADO.NET OleDb")
            ' Index 1 is "ADO.NET Odbc", which btnTest upper-cases to "ADO.NET ODBC"; by default
            ' an Oracle string is therefore passed through xCnnStrToOdbc when tested.
            cobLinkType.SelectedIndex = 1
            lblLinkType.Visible = True
            cobLinkType.Visible = True
        Else
            cobLinkType.Items.Clear()
            cobLinkType.Items.Add("ADO.NET")
            cobLinkType.Items.Add("ADO")
            cobLinkType.SelectedIndex = 1
            lblLinkType.Visible = True
            cobLinkType.Visible = True
        End If
    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' Errors are ignored; a failed write leaves bOk False, so no success message is shown.
        On Error Resume Next
        Dim bOk As Boolean = False
        ' Writes an empty string and driver for the current type name. Only on a True result does
        ' the form close.
        bOk = xSetSystemProFile(m_ConfigData, "数据链接", cobDataBase.Text, "", "")
        If bOk Then
            ModPub.MsgBox("数据库 [" & cobDataBase.Text & "]已恢复到默认链接方式!", MsgBoxStyle.Information, "系统提示")
            Me.Close()
        Else
            ModPub.MsgBox("保存数据失败!", MsgBoxStyle.Critical, "系统提示")
        End If
    End Sub

    Private Sub cobLinkType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobLinkType.SelectedIndexChanged
        ' Items.Clear in OnInitDriverType raises this event with an empty list, and this guard
        ' skips that call.
        If cobLinkType.Items.Count = 0 Then Exit Sub
        Dim strCommon As String
        ' Shared tail of both templates. {SRV}, {PORT} and {INSTANCE}, together with {UID} and
        ' {PWD} below, are the braces that btnTest's check catches until the user replaces them.
        strCommon = " Data Source=(DESCRIPTION = (ADDRESS_LIST = (ADDRESS = (PROTOCOL = TCP)(HOST={SRV})"
        strCommon = strCommon & " (PORT={PORT})))"
        strCommon = strCommon & "(CONNECT_DATA=(SID={INSTANCE})))"

        ' Only these two entries rewrite the box; choosing any other driver keeps the current
        ' text.
        Select Case cobLinkType.Text
            Case "OracleOleDb"
                txtConn.Text = "Provider=OraOLEDB.Oracle.1;OlE DB Services=-4;Persist Security Info=True;User ID={UID};Password={PWD};" & strCommon
            Case "MSOleDb"
                txtConn.Text = "Provider=MSDAORA.1;OlE DB Services=-4;Persist Security Info=True;User ID={UID};Password={PWD};" & strCommon
        End Select
    End Sub


End Class
