' Wraps one OleDb connection made through DbProviderFactories and runs the SQL in CommandText
' against it, returning a reader, DataSet, DataTable, scalar, affected-row count, key/value table,
' success flag or error message. Callers set ConnectionString and CommandText first. Each execute
' method then calls CheckPar, opens the shared connection only if it is closed, and builds a new
' command on it. The connection stays open between calls and is closed by DisposeCon, which also
' runs when ConnectionString or P8Connection changes, so the next call reopens with the new
' settings.
Option Explicit On

Imports System.Data.Common

Imports System
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography

Public Class clsInterBase
    Private mProviderName As String
    Private mDbProviderFactory As DbProviderFactory

    Private mExeStr As String


    Private mP8Connection As DbConnection
    Private mP8Command As DbCommand
    Private mP8DataReader As DbDataReader
    Private mP8DataAdapter As DbDataAdapter
    Private mP8Transaction As DbTransaction


    Private mCommandText As String
    Private mConnectionString As String

    Private mDataSet As DataSet
    Private mDataRow As DataRow

    Public Event DbChange(ByVal sCon As String)

    ''' <summary>
    ''' If the OleDb factory cannot be obtained, the error is only shown; mP8Connection stays
    ''' Nothing, and CheckPar then reports it on every execute call.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            mProviderName = "System.Data.OleDb"
            mDbProviderFactory = DbProviderFactories.GetFactory(mProviderName)
            mP8Connection = mDbProviderFactory.CreateConnection()

        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    Public Property P8Connection() As DbConnection
        Get
            Return mP8Connection
        End Get
        Set(ByVal value As DbConnection)
            ' The old connection is closed only when a different object is assigned; the new value
            ' replaces it in either case.
            If mP8Connection IsNot value Then
                DisposeCon()
            End If
            mP8Connection = value

        End Set
    End Property

    Public Property P8Command() As DbCommand
        Get
            Return mP8Command
        End Get
        Set(ByVal value As DbCommand)
            mP8Command = value
        End Set
    End Property

    Public Property P8DataReader() As DbDataReader
        Get
            Return mP8DataReader
        End Get
        Set(ByVal value As DbDataReader)
            mP8DataReader = value
        End Set
    End Property

    Public Property P8DataAdapter() As DbDataAdapter
        Get
            Return mP8DataAdapter
        End Get
        Set(ByVal value As DbDataAdapter)
            mP8DataAdapter = value
        End Set
    End Property

    Public Property P8Transaction() As DbTransaction
        Get
            Return mP8Transaction
        End Get
        Set(ByVal value As DbTransaction)
            On Error Resume Next
            mP8Transaction = value
        End Set
    End Property


    Public Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal value As String)
            ' A changed string closes the connection because the execute methods copy
            ' ConnectionString into it only while it is Closed; otherwise the old database would
            ' stay in use.
            If mConnectionString <> value Then
                DisposeCon()
            End If
            mConnectionString = value
        End Set
    End Property

    Public Property CommandText() As String
        Get
            Return mCommandText
        End Get
        Set(ByVal value As String)
            mCommandText = value
        End Set
    End Property

    ''' <summary>
    ''' Common precondition for the execute methods: it shows a message for the first missing item
    ''' and returns False, and each caller then returns its own empty result (Nothing, 0 or False).
    ''' </summary>
    Private Function CheckPar() As Boolean
        CheckPar = False
        If IsNothing(mP8Connection) = True Then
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


    Public Sub DisposeCon()

        Try
            If mP8Connection Is Nothing Then
                Exit Sub
            End If

            ' Only the open state is ended; the connection object is kept so the execute methods
            ' can reopen it.
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If

        Catch ex As Exception
            ' Re-raises the caught failure through the Err object so the caller receives it as an
            ' error; the query methods below follow the same pattern.
            Err.Raise(Err.Number, Err.Source, _
                             Err.Description, Nothing, Nothing)
        End Try
    End Sub

    Public Function GetDataReader() As DbDataReader
        GetDataReader = Nothing

        Try
            If CheckPar() = False Then
                GetDataReader = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            ' A CommandTimeout of 0 makes the command wait without limit, which every execute
            ' method uses.
            mP8Command.CommandTimeout = 0
            ' A reader left open on this connection would stop a new command, so it is closed
            ' first; a reader returned earlier becomes unusable after the next GetDataReader.
            If IsNothing(mP8DataReader) = False Then
                If mP8DataReader.IsClosed = False Then
                    mP8DataReader.Close()
                End If
            End If

            mP8DataReader = mP8Command.ExecuteReader
            GetDataReader = mP8DataReader
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                            Err.Description, Nothing, Nothing)
        End Try

    End Function

    Public Function GetDataSet() As DataSet
        GetDataSet = Nothing
        Try
            If CheckPar() = False Then
                GetDataSet = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            ' A new DataSet and adapter are built on every call, so results already handed to
            ' callers are not overwritten.
            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandTimeout = 0
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.Fill(mDataSet)

            GetDataSet = mDataSet
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                        Err.Description, Nothing, Nothing)
        Finally

        End Try

    End Function

    Public Function GetDataTable() As DataTable
        GetDataTable = Nothing
        Try
            If CheckPar() = False Then
                GetDataTable = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandTimeout = 0
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.Fill(mDataSet)


            ' Only the first table is returned; if the command produced no table, the result is
            ' Nothing and no error is raised.
            If mDataSet.Tables.Count > 0 Then
                GetDataTable = mDataSet.Tables(0)
                Exit Function
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                        Err.Description, Nothing, Nothing)
        Finally

        End Try

    End Function
    Public Function GetRowCount() As Integer
        ' A failed CheckPar gives 0; otherwise the result is the affected-row count that
        ' ExecuteNonQuery reports.
        GetRowCount = -1
        Try
            If CheckPar() = False Then
                GetRowCount = 0
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            GetRowCount = mP8Command.ExecuteNonQuery
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                      Err.Description, Nothing, Nothing)
        Finally

        End Try
    End Function


    Public Function GetValue() As Object
        GetValue = Nothing
        Try
            If CheckPar() = False Then
                GetValue = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            ' ExecuteScalar yields the first column of the first row, or Nothing when no row comes
            ' back.
            GetValue = mP8Command.ExecuteScalar
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                    Err.Description, Nothing, Nothing)
        Finally

        End Try
    End Function

    Public Function GetValues() As ArrayList
        Dim arrLst As New ArrayList
        GetValues = arrLst
        Try
            If CheckPar() = False Then
                GetValues = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If
            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.SelectCommand.CommandTimeout = 0
            mP8DataAdapter.Fill(mDataSet)

            GetValues = arrLst
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                Err.Description, Nothing, Nothing)
        Finally

        End Try
    End Function

    Public Function GetOraTns() As Hashtable
        Dim haTable As New Hashtable
        GetOraTns = haTable
        Try
            If CheckPar() = False Then
                GetOraTns = Nothing
                Exit Function
            End If


            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If
            Dim i%
            mDataSet = New DataSet
            mP8DataAdapter = mDbProviderFactory.CreateDataAdapter()
            mP8Command = mP8Connection.CreateCommand
            mP8DataAdapter.SelectCommand = mP8Command
            mP8DataAdapter.SelectCommand.CommandText = CommandText
            mP8DataAdapter.SelectCommand.CommandTimeout = 0
            mP8DataAdapter.Fill(mDataSet)

            ' i first records whether the first table has rows and is then reused as the loop
            ' index.
            If IsNothing(mDataSet) = True OrElse mDataSet.Tables.Count = 0 OrElse mDataSet.Tables(0).Rows.Count = 0 Then
                i = 0
            Else
                i = 1
            End If

            If i = 1 Then
                For i = 0 To mDataSet.Tables(0).Rows.Count - 1
                    ' Column 0 is the key and column 1 the value, and the first row wins for a
                    ' repeated key, so rows (A,1),(A,2),(B,3) give {A:1, B:3}. No rows gives an
                    ' empty Hashtable, not Nothing.
                    If Not haTable.Contains(mDataSet.Tables(0).Rows(i).Item(0)) Then
                        haTable.Add(mDataSet.Tables(0).Rows(i).Item(0), mDataSet.Tables(0).Rows(i).Item(1))
                    End If
                Next
            End If
            GetOraTns = haTable

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, _
                Err.Description, Nothing, Nothing)
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Returns True when the statement runs without throwing. The statement really executes, so a
    ''' data-changing command takes effect. Any failure, including a failed CheckPar, gives False
    ''' without raising an error.
    ''' </summary>
    Public Function CheckSQL() As Boolean
        CheckSQL = False
        Try
            If CheckPar() = False Then
                CheckSQL = False
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            mP8Command.ExecuteScalar()
            CheckSQL = True
        Catch
            CheckSQL = False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string on success, Nothing when CheckPar fails and the exception message
    ''' otherwise, so callers test the result instead of catching errors.
    ''' </summary>
    Public Function Exec() As String
        Try
            Exec = ""
            If CheckPar() = False Then
                Exec = Nothing
                Exit Function
            End If

            If mP8Connection.State = ConnectionState.Closed Then
                mP8Connection.ConnectionString = ConnectionString
                mP8Connection.Open()
            End If

            mP8Command = mP8Connection.CreateCommand
            mP8Command.Connection = mP8Connection
            mP8Command.CommandText = CommandText
            mP8Command.CommandTimeout = 0
            mP8Command.ExecuteNonQuery()
        Catch ex As Exception
            Exec = ex.Message
        Finally

        End Try
    End Function

End Class
