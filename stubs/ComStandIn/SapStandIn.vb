' Stand-in for the SAP GUI's function control (the COM classes SAP.Functions and
' SAP.Functions.unicode, with their Connection, Function, Parameter and Table objects) and for the
' SAP system behind it (a host), which can't be had here. The system is a database of the database
' stand-in (stubs/DbStandIn): the application server names <StandInDataFolder>/<server>.db, reached
' through DbProviderFactories (System.Data.OleDb), whose tables (T000, T001, BKPF ...) hold the SAP
' tables' fields as columns. It offers the one function module the callers call, RFC_READ_TABLE:
' QUERY_TABLE, DELIMITER, OPTIONS (the WHERE text, as given), FIELDS (empty: all fields, filled on
' return) and DATA (one WA line a row, the field values joined by the delimiter).
' Members: those p8SAP clsSAPInfo, frmSAPRFC and frmSAPRFCnew use.
Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("SAP.Functions")>
Public Class SapFunctions
    Private mConnection As Object

    ''' <summary>登录所用的连接对象; 没有设置时新建一个 (尚未登录)。</summary>
    Public Property Connection() As Object
        Get
            If mConnection Is Nothing Then mConnection = New SapConnection
            Return mConnection
        End Get
        Set(ByVal value As Object)
            mConnection = value
        End Set
    End Property

    ''' <summary>取函数模块; 只有 RFC_READ_TABLE。</summary>
    Public Function Add(ByVal FunctionName As String) As SapFunction
        If String.Compare(Trim(FunctionName), "RFC_READ_TABLE", True) <> 0 Then Throw New ArgumentException("函数模块不存在: " & FunctionName)
        Return New SapFunction(Me)
    End Function
End Class

''' <summary>Unicode 版的函数控件; 此处文本本来就是 Unicode, 与非 Unicode 版相同。</summary>
<ProgId("SAP.Functions.unicode")>
Public Class SapFunctionsUnicode
    Inherits SapFunctions
End Class

Public Class SapConnection
    Public Property ApplicationServer() As String = ""
    Public Property Client() As String = ""
    Public Property User() As String = ""
    Public Property Password() As String = ""
    Public Property Language() As String = ""
    Friend mDb As DbConnection

    ''' <summary>1 = 已登录, 0 = 未登录。</summary>
    Public ReadOnly Property IsConnected() As Integer
        Get
            Return If(mDb IsNot Nothing AndAlso mDb.State = ConnectionState.Open, 1, 0)
        End Get
    End Property

    ''' <summary>
    ''' 登录: Silent 为假时先显示登录对话框 (系统 = 应用服务器, 集团, 用户, 口令, 语言), 取消返回 False;
    ''' 然后打开该系统的数据库, 打不开返回 False。
    ''' </summary>
    Public Function Logon(ByVal hWnd As Object, ByVal Silent As Boolean) As Boolean
        If Not Silent AndAlso Not xLogonDialog() Then Return False
        Logoff()
        Try
            Dim b As New DbConnectionStringBuilder()
            b("Data Source") = ApplicationServer
            mDb = DbProviderFactories.GetFactory("System.Data.OleDb").CreateConnection()
            mDb.ConnectionString = b.ConnectionString
            mDb.Open()
            Return True
        Catch ex As Exception
            mDb = Nothing
            Return False
        End Try
    End Function

    Public Sub Logoff()
        If mDb IsNot Nothing Then mDb.Close()
        mDb = Nothing
    End Sub

    Private Function xLogonDialog() As Boolean
        Using f As New Form With {.Text = "SAP 登录", .ClientSize = New Size(300, 190), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
            Dim cobSystem As New ComboBox With {.Name = "cobApplicationServer", .Text = ApplicationServer}
            ' 可选的系统: 数据文件夹中的 <服务器>.db
            Dim sFolder As String = ConfigurationManager.AppSettings("StandInDataFolder") & ""
            If sFolder <> "" Then sFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFolder)
            If sFolder <> "" AndAlso Directory.Exists(sFolder) Then cobSystem.Items.AddRange(Directory.GetFiles(sFolder, "*.db").Select(Function(s) Path.GetFileNameWithoutExtension(s)).ToArray())
            Dim arrBoxes() As Control = {cobSystem, New TextBox With {.Name = "txtClient", .Text = Client}, New TextBox With {.Name = "txtUser", .Text = User},
                New TextBox With {.Name = "txtPassword", .Text = Password, .UseSystemPasswordChar = True}, New TextBox With {.Name = "txtLanguage", .Text = Language}}
            Dim arrCaptions() As String = {"系统", "集团", "用户", "口令", "语言"}
            For i As Integer = 0 To arrBoxes.Length - 1
                f.Controls.Add(New Label With {.Text = arrCaptions(i), .Bounds = New Rectangle(10, 13 + i * 28, 60, 20)})
                arrBoxes(i).Bounds = New Rectangle(80, 10 + i * 28, 210, 22)
                f.Controls.Add(arrBoxes(i))
            Next
            Dim btnOK As New Button With {.Text = "登录", .DialogResult = DialogResult.OK, .Bounds = New Rectangle(130, 155, 75, 25)}
            Dim btnCancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(215, 155, 75, 25)}
            f.Controls.AddRange(New Control() {btnOK, btnCancel})
            f.AcceptButton = btnOK : f.CancelButton = btnCancel
            If f.ShowDialog() <> DialogResult.OK Then Return False
            ApplicationServer = Trim(cobSystem.Text) : Client = arrBoxes(1).Text : User = arrBoxes(2).Text
            Password = arrBoxes(3).Text : Language = arrBoxes(4).Text
            Return True
        End Using
    End Function
End Class

''' <summary>函数模块 RFC_READ_TABLE。</summary>
Public Class SapFunction
    Private mFunctions As SapFunctions
    Private mExports As New Dictionary(Of String, SapParameter)(StringComparer.OrdinalIgnoreCase) From {{"QUERY_TABLE", New SapParameter}, {"DELIMITER", New SapParameter}}
    Private mTables As New Dictionary(Of String, SapTable)(StringComparer.OrdinalIgnoreCase) From {
        {"OPTIONS", New SapTable("TEXT")}, {"FIELDS", New SapTable("FIELDNAME", "OFFSET", "LENGTH", "TYPE", "FIELDTEXT")}, {"DATA", New SapTable("WA")}}
    Private mException As String = ""

    Friend Sub New(ByVal f As SapFunctions)
        mFunctions = f
    End Sub

    Public Function Exports(ByVal Name As String) As SapParameter
        Return mExports(Name)
    End Function

    Public Function Tables(ByVal Name As String) As SapTable
        Return mTables(Name)
    End Function

    ''' <summary>上次调用失败时的异常名 (TABLE_NOT_AVAILABLE, FIELD_NOT_VALID, OPTION_NOT_VALID ...)。</summary>
    Public ReadOnly Property Exception() As String
        Get
            Return mException
        End Get
    End Property

    ''' <summary>在系统上执行: 读 QUERY_TABLE 的行, 放入 DATA; 失败返回 False, 原因见 Exception。</summary>
    Public Function [Call]() As Boolean
        mException = ""
        Dim cn As SapConnection = TryCast(mFunctions.Connection, SapConnection)
        If cn Is Nothing OrElse cn.IsConnected <> 1 Then mException = "SYSTEM_FAILURE" : Return False
        Dim sTable As String = xName(Trim(mExports("QUERY_TABLE").Value & ""))
        Dim sDelimiter As String = mExports("DELIMITER").Value & ""

        ' 表的字段; 表不存在时 TABLE_NOT_AVAILABLE
        Dim arrColumns As New List(Of String)
        Try
            Using r As DbDataReader = xReader(cn, "SELECT * FROM " & sTable & " WHERE 1 = 0")
                For i As Integer = 0 To r.FieldCount - 1
                    arrColumns.Add(r.GetName(i))
                Next
            End Using
        Catch ex As System.Exception
            mException = "TABLE_NOT_AVAILABLE" : Return False
        End Try

        Dim tFields As SapTable = mTables("FIELDS")
        If tFields.RowCount = 0 Then
            For Each sColumn As String In arrColumns
                tFields.AppendRow()
                tFields(tFields.RowCount, "FIELDNAME") = sColumn
            Next
        End If
        Dim arrFields As New List(Of String)
        For iRow As Integer = 1 To tFields.RowCount
            Dim sField As String = Trim(tFields(iRow, "FIELDNAME") & "")
            If Not arrColumns.Any(Function(s) String.Compare(s, sField, True) = 0) Then mException = "FIELD_NOT_VALID" : Return False
            arrFields.Add(xName(sField))
        Next

        Dim sWhere As String = ""
        For iRow As Integer = 1 To mTables("OPTIONS").RowCount
            sWhere &= " " & mTables("OPTIONS")(iRow, "TEXT")
        Next
        Dim sSql As String = "SELECT " & Join(arrFields.ToArray(), ", ") & " FROM " & sTable
        If Trim(sWhere) <> "" Then sSql &= " WHERE" & sWhere

        Dim tData As SapTable = mTables("DATA")
        tData.Rows.RemoveAll()
        Try
            Using r As DbDataReader = xReader(cn, sSql)
                While r.Read()
                    Dim arrValues(r.FieldCount - 1) As String
                    For i As Integer = 0 To r.FieldCount - 1
                        arrValues(i) = If(TypeOf r(i) Is IFormattable, CType(r(i), IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), r(i) & "")
                    Next
                    tData.AppendRow()
                    tData(tData.RowCount, "WA") = Join(arrValues, sDelimiter)
                End While
            End Using
        Catch ex As System.Exception
            tData.Rows.RemoveAll()
            mException = "OPTION_NOT_VALID" : Return False
        End Try
        Return True
    End Function

    Private Shared Function xReader(ByVal cn As SapConnection, ByVal sSql As String) As DbDataReader
        Dim cmd As DbCommand = cn.mDb.CreateCommand()
        cmd.CommandText = sSql
        Return cmd.ExecuteReader()
    End Function

    Private Shared Function xName(ByVal s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function
End Class

Public Class SapParameter
    Public Property Value() As Object = ""
End Class

''' <summary>表参数: 行与列都从 1 起; 列可按名称或序号。</summary>
Public Class SapTable
    Private mColumns() As String
    Friend mRows As New List(Of Object())
    Private mRowsObject As SapRows

    Friend Sub New(ByVal ParamArray arrColumns() As String)
        mColumns = arrColumns
        mRowsObject = New SapRows(Me)
    End Sub

    Public ReadOnly Property Rows() As SapRows
        Get
            Return mRowsObject
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Return mRows.Count
        End Get
    End Property

    ''' <summary>在末尾加一空行。</summary>
    Public Sub AppendRow()
        Dim arrRow(mColumns.Length - 1) As Object
        For i As Integer = 0 To arrRow.Length - 1
            arrRow(i) = ""
        Next
        mRows.Add(arrRow)
    End Sub

    Default Public Property Value(ByVal Row As Integer, ByVal Column As Object) As Object
        Get
            Return mRows(Row - 1)(xColumn(Column))
        End Get
        Set(ByVal value As Object)
            mRows(Row - 1)(xColumn(Column)) = value
        End Set
    End Property

    ''' <summary>全部行, 二维数组 (行, 列), 下标都从 1 起。</summary>
    Public ReadOnly Property Data() As Object
        Get
            Dim v As Array = Array.CreateInstance(GetType(Object), New Integer() {mRows.Count, mColumns.Length}, New Integer() {1, 1})
            For iRow As Integer = 1 To mRows.Count
                For iCol As Integer = 1 To mColumns.Length
                    v.SetValue(mRows(iRow - 1)(iCol - 1), iRow, iCol)
                Next
            Next
            Return v
        End Get
    End Property

    Private Function xColumn(ByVal Column As Object) As Integer
        If Not TypeOf Column Is String Then Return CInt(Column) - 1
        Dim i As Integer = Array.FindIndex(mColumns, Function(s) String.Compare(s, CStr(Column), True) = 0)
        If i < 0 Then Throw New ArgumentException("表中没有该列: " & CStr(Column))
        Return i
    End Function
End Class

Public Class SapRows
    Private mTable As SapTable

    Friend Sub New(ByVal t As SapTable)
        mTable = t
    End Sub

    Public Sub RemoveAll()
        mTable.mRows.Clear()
    End Sub

    ''' <summary>删除第 Index 行 (从 1 起)。</summary>
    Public Sub Remove(ByVal Index As Integer)
        mTable.mRows.RemoveAt(Index - 1)
    End Sub
End Class
