' Runs SQL through late-bound ADO COM objects and returns the results as ADO.NET types. Callers
' set ConnectionString and CommandText first, then call a query or execute method. Each of these
' builds a new connection and recordset in OnCreateObject, validates them with CheckPar, does its
' work and closes the ADO objects in Finally, so nothing stays open between calls. Read methods
' copy rows into a DataTable through OnGetTable; execute methods call Connection.Execute. Failures
' are re-raised through Err.Raise, except that GetValue shows a message box and Exec returns the
' message text.
Imports System.Data.Common
Imports System.Data
Imports SysProg

Public Class clsAdoCon
    ''' <summary>
    ''' Late-bound ADO Connection and Recordset, replaced on every call by OnCreateObject and closed
    ''' and released in that call's Finally block.
    ''' </summary>
    Private mP8Connection As Object
    Private mRecordset As Object
    Private mCommandText As String
    Private mConnectionString As String

    Public Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal Value As String)
            mConnectionString = Value
        End Set
    End Property
    Public Property CommandText() As String
        Get
            Return (mCommandText)
        End Get
        Set(ByVal Value As String)
            mCommandText = Value
        End Set
    End Property

    ''' <summary>
    ''' Checks in a fixed order: the ADO object, then ConnectionString, then CommandText. The first
    ''' failed check shows a warning box and returns False, and the caller then returns an empty
    ''' result.
    ''' </summary>
    Private Function CheckPar() As Boolean
        CheckPar = False
        If IsNothing(mP8Connection) Then
            ModPub.MsgBox("当前提供的数据库程序名无效或不支持该数据库 ! ", MsgBoxStyle.Exclamation, "")
            Exit Function
        End If
        If ConnectionString = "" Then
            ModPub.MsgBox("请先指定连接字符串[ConnectionString] ! ", MsgBoxStyle.Exclamation, "")
            Exit Function
        End If
        If CommandText = "" Then
            ModPub.MsgBox("请先指定操作语句[CommandText] ! ", MsgBoxStyle.Exclamation, "")
            Exit Function
        End If
        CheckPar = True
    End Function

    Private Sub OnCreateObject()
        mP8Connection = CreateObject("ADODB.Connection")
        ' adUseClient cursor location, and a command timeout of 0, which means ADO waits with no
        ' limit.
        mP8Connection.CursorLocation = 3
        mP8Connection.CommandTimeout = 0

        mRecordset = CreateObject("ADODB.Recordset")
    End Sub

    ''' <summary>
    ''' Raises an error telling the caller to use GetDataSet or GetDataTable, so no reader is ever
    ''' returned.
    ''' </summary>
    Function GetDataReader() As DbDataReader
        Err.Raise(Err.Number, Err.Source, "请使用方法GetDataSet或GetDataTable")
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies an open ADO recordset into a new DataTable. Every column is typed Object, and fields
    ''' are copied by position.
    ''' </summary>
    Private Function OnGetTable(ByVal r) As DataTable
        Dim M As New DataTable, c1 As DataColumn, Rw As DataRow, Fld
        Dim X As Integer, X2 As Integer

        ' On any COM error the code jumps straight to the return, so the caller gets whatever
        ' columns and rows were already added.
        On Error GoTo ExitF
        ' Because = binds tighter than Not, this reduces to "neither BOF nor EOF". An empty
        ' recordset therefore gives a table with no columns and no rows.
        If Not (Not r.BOF AndAlso Not r.EOF) = False Then
            r.MoveFirst()
            For X = 0 To r.Fields.Count - 1
                Fld = r.Fields(X)
                c1 = New DataColumn(Fld.Name, GetType(Object)) : M.Columns.Add(c1)
            Next X
            ' Rewinds after the schema pass so that the row loop starts at the first record.
            r.MoveFirst()
            Do While Not r.EOF
                Rw = M.NewRow
                For X2 = 0 To r.Fields.Count - 1
                    Rw(X2) = r.Fields(X2).value
                Next X2
                M.Rows.Add(Rw)
                r.MoveNext()
            Loop
        End If
ExitF:
        Return M
    End Function

    Function GetDataSet() As DataSet
        Dim DtS As DataSet = Nothing
        Try
            OnCreateObject()
            ' Exit Function inside Try still runs the Finally cleanup, which closes the objects
            ' just created.
            If Not CheckPar() Then GetDataSet = Nothing : Exit Function
            With mP8Connection
                ' A newly created connection is not open (State 1 is adStateOpen), so the
                ' recordset opens from the connection string with its own connection. The
                ' arguments 3 and 1 are adOpenStatic and adLockReadOnly.
                If .State <> 1 Then
                    mRecordset.Open(CommandText, ConnectionString, 3, 1)
                Else
                    mRecordset.Open(CommandText, mP8Connection, 3, 1)
                End If
            End With
            Dim D As New DataSet
            D.Tables.Add(OnGetTable(mRecordset))
            DtS = D
        Catch ex As Exception
            ' Re-raises the error with its original number and source, so callers see the ADO
            ' error itself.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            ' The inner Try swallows errors from cleanup, for example when CreateObject failed and
            ' the objects are Nothing.
            Try
                ' The recordset is closed first, and with it the connection it opened itself.
                If mRecordset.State = 1 Then mRecordset.Close()
                With mP8Connection
                    If .State = 1 Then mP8Connection.Close()
                End With
                mP8Connection = Nothing : mRecordset = Nothing
            Catch ex As Exception
            End Try
        End Try
        Return DtS
    End Function

    Function GetDataTable() As DataTable
        Dim DtT As DataTable = Nothing
        Try
            OnCreateObject()
            If Not CheckPar() Then GetDataTable = Nothing : Exit Function
            With mP8Connection
                If .State <> 1 Then
                    mRecordset.Open(CommandText, ConnectionString, 3, 1)
                Else
                    mRecordset.Open(CommandText, mP8Connection, 3, 1)
                End If
            End With
            DtT = OnGetTable(mRecordset)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            Try
                If mRecordset.State = 1 Then mRecordset.Close()
                With mP8Connection
                    If .State = 1 Then mP8Connection.Close()
                End With
                mRecordset = Nothing : mP8Connection = Nothing
            Catch ex As Exception
            End Try
        End Try
        Return DtT
    End Function

    Function GetRowCount() As Integer
        Dim mCount As Integer
        Try
            OnCreateObject()
            If Not CheckPar() Then GetRowCount = 0 : Exit Function
            With mP8Connection
                ' Unlike the read methods, this method opens the connection itself because
                ' Connection.Execute needs an open connection.
                If .State <> 1 Then .Open(ConnectionString)
                ' mCount is passed by reference and receives the records-affected count from
                ' Execute.
                .Execute(CommandText, mCount, -1)
            End With
            ' Any count of zero or below is reported as -1. For example, 5 affected rows return 5,
            ' and 0 returns -1.
            GetRowCount = IIf(mCount <= 0, -1, mCount)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            Try
                With mP8Connection
                    If .State = 1 Then .Close()
                End With
                mP8Connection = Nothing : mRecordset = Nothing
            Catch ex As Exception
            End Try
        End Try
    End Function
    Public Function GetValue() As Object
        GetValue = Nothing
        Try
            OnCreateObject()
            If Not CheckPar() Then GetValue = Nothing : Exit Function
            With mP8Connection
                If .State <> 1 Then
                    mRecordset.Open(mCommandText, mConnectionString, 3, 1)
                Else
                    mRecordset.Open(mCommandText, mP8Connection, 3, 1)
                End If
            End With
            ' Only the first field of the first record is returned. An empty result leaves the
            ' initial Nothing in place.
            If Not mRecordset.EOF Then
                GetValue = mRecordset.Fields(0).Value
            End If
        Catch ex As Exception
            ' Unlike the other methods, this one shows the error in a message box instead of
            ' raising it, and the caller gets Nothing.
            ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly, "")
        Finally
            Try
                If mRecordset.State = 1 Then mRecordset.Close()
                If mP8Connection.State = 1 Then mP8Connection.Close()
                mP8Connection = Nothing
            Catch ex As Exception

            End Try
        End Try
    End Function

    Function GetValues() As ArrayList
        GetValues = New ArrayList
        Try
            OnCreateObject()
            ' When validation fails the result is Nothing, not an empty list. When the query
            ' simply returns no rows, the result is an empty list.
            If Not CheckPar() Then GetValues = Nothing : Exit Function
            With mP8Connection
                If .State <> 1 Then
                    mRecordset.Open(CommandText, ConnectionString, 3, 1)
                Else
                    mRecordset.Open(CommandText, mP8Connection, 3, 1)
                End If
            End With
            Dim Dvs As DataTable = OnGetTable(mRecordset)
            If Not IsNothing(Dvs) AndAlso Dvs.Rows.Count <> 0 Then
                For mI As Integer = 0 To Dvs.Rows.Count - 1
                    ' Only column 0 of each row is collected, in row order.
                    GetValues.Add(Dvs.Rows(mI).Item(0))
                Next
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            Try
                If mRecordset.State = 1 Then mRecordset.Close()
                With mP8Connection
                    If .State = 1 Then mP8Connection.Close()
                End With
                mP8Connection = Nothing : mRecordset = Nothing
            Catch ex As Exception

            End Try
        End Try
    End Function

    Public Function CheckSQL() As Boolean
        CheckSQL = False
        Try
            OnCreateObject()
            If Not CheckPar() Then CheckSQL = False : Exit Function
            With mP8Connection
                If .State <> 1 Then .Open(ConnectionString)
                ' Runs the statement only to see whether it succeeds. Any result set is discarded.
                .Execute(CommandText, 0, -1)
            End With
            CheckSQL = True
        Catch ex As Exception
            ' Raises the error, so a False result reaches the caller only when CheckPar fails.
            CheckSQL = False : Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            Try
                With mP8Connection
                    If .State = 1 Then .Close()
                End With
                mP8Connection = Nothing
                mRecordset = Nothing
            Catch ex As Exception
            End Try
        End Try
    End Function

    Function Exec() As String
        Exec = ""
        Try
            OnCreateObject()
            ' Three possible results: an empty string means success, Nothing means validation
            ' failed, and any other text is the exception message.
            If Not CheckPar() Then Exec = Nothing : Exit Function
            With mP8Connection
                If .State <> 1 Then .Open(ConnectionString)
                .Execute(CommandText, 0, -1)
            End With
        Catch ex As Exception
            Exec = ex.Message
        Finally
            Try
                With mP8Connection
                    If .State = 1 Then .Close()
                End With
                mP8Connection = Nothing : mRecordset = Nothing
            Catch ex As Exception

            End Try
        End Try
    End Function
End Class
