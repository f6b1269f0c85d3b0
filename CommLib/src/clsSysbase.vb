''' <summary>
''' Wraps a database provider loaded at run time from a dll under the application's support folder,
''' and runs the SQL in CommandText against ConnectionString through late-bound connection, command
''' and adapter objects. The constructor resolves the provider types and builds one shared
''' connection. Every query method but GetDataReader checks the settings, opens the connection if it
''' is closed, creates a fresh command (and an adapter where rows are read), runs it, and closes the
''' connection in Finally. Callers therefore set ConnectionString and CommandText before any call.
''' GetDataSet alone also asks the server for its charset and re-decodes every string in the result
''' as GB2312.
''' </summary>
Public Class clsSysbase
#Region "变量定义"
    Private mExeStr As String
    ''' <summary>
    ''' Provider types resolved once in New; the query methods build new command and adapter
    ''' instances from them on each call.
    ''' </summary>
    Private mTypeP8Connection, mTypeP8Command, mTypeP8DataAdapter, mTypeP8Transaction As Object
    ''' <summary>
    ''' Held as Object, so every member used on them is resolved at run time. The connection is
    ''' created once and reused; command and adapter are replaced on every call.
    ''' </summary>
    Private mP8Connection, mP8Command, mP8DataAdapter As Object
    Private mCommandText As String
    Private mConnectionString As String
    Private mDataSet As DataSet
    Private mDataRow As DataRow

    Private mClientPath As String
    Private mDllPath As String
    Private mDllName As String
#End Region

#Region "属性定义"
    Public Sub New(Optional ByVal _mDllName As String = "Sybase.Data.AseClient")
        Try
            mDllName = _mDllName
            ' The folder is Support\Sybase\ADONET\dll under the path clsFile.GetSupportParentPath
            ' returns. With the default name, the dll path becomes that folder plus
            ' \Sybase.Data.AseClient.dll.
            mClientPath = clsFile.GetSupportParentPath() & "\Support\" & "Sybase" & "\ADONET\dll"

            ' Adds the client folder to this process's PATH so that libraries beside the provider
            ' dll can be found. The folder is appended only once per process.
            Dim sPath As String = System.Environment.GetEnvironmentVariable("PATH")
            ' Both sides are wrapped in semicolons and lowercased, so only a whole PATH entry
            ' matches, ignoring case; an entry ending in dll2 does not count as the dll folder.
            If Not (";" & sPath & ";").ToLower().Contains(";" & mClientPath.ToLower() & ";") Then
                System.Environment.SetEnvironmentVariable("PATH", sPath + ";" + mClientPath)
            End If
            mDllPath = mClientPath & "\" & mDllName & ".dll"

            ' Each result is later passed to Activator.CreateInstance, so it stands for the
            ' provider class with the given name inside the dll at mDllPath.
            mTypeP8Connection = clsComm.xCreateObject(mDllPath, mDllName, "AseConnection")
            mTypeP8Command = clsComm.xCreateObject(mDllPath, mDllName, "AseCommand")
            mTypeP8DataAdapter = clsComm.xCreateObject(mDllPath, mDllName, "AseDataAdapter")

            ' Only the connection is built here. If any earlier step throws, the Catch shows the
            ' message and mP8Connection stays Nothing, which CheckPar then reports on every call.
            mP8Connection = Activator.CreateInstance(mTypeP8Connection)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    Public Property ConnectionString() As String
        Get
            Return Me.mConnectionString
        End Get
        Set(ByVal Value As String)
            Me.mConnectionString = Value
            ' An open connection is closed before the new string is applied, so the next open uses
            ' it. If the constructor failed, the value is only stored.
            If Not IsNothing(mP8Connection) Then
                If mP8Connection.State = ConnectionState.Open Then
                    mP8Connection.Close()
                End If
                mP8Connection.ConnectionString = Me.mConnectionString
            End If
        End Set
    End Property

    Public Property CommandText() As String
        Get
            Return Me.mCommandText
        End Get
        Set(ByVal Value As String)
            Me.mCommandText = Value
        End Set
    End Property
#End Region

#Region "方法定义"
    ''' <summary>
    ''' Returns True only when a connection object exists and both ConnectionString and CommandText
    ''' are non-empty. Each failed check shows a message box and leaves through Exit Function, so
    ''' the result is the default False.
    ''' </summary>
    Private Function CheckPar() As Boolean
        '检查当前的连接是否合法
        If IsNothing(mP8Connection) Then
            MsgBox("当前提供的数据库程序名无效或不支持该数据库 ! ", MsgBoxStyle.Exclamation, "") : Exit Function
        End If

        If ConnectionString = "" Then
            MsgBox("请先指定连接字符串[ConnectionString] ! ", MsgBoxStyle.Exclamation, "") : Exit Function
        End If

        If CommandText = "" Then
            MsgBox("请先指定操作语句[CommandText] ! ", MsgBoxStyle.Exclamation, "") : Exit Function
        End If


        Return True
    End Function

    Public Function GetDataReader() As System.Data.Common.DbDataReader
        ' Raises an error telling the caller to use GetDataSet or GetDataTable, so the Nothing
        ' assignment after it is not reached.
        Err.Raise(Err.Number, Err.Source, "请使用方法GetDataSet或GetDataTable", Nothing, Nothing)
        GetDataReader = Nothing
    End Function

    Public Function GetDataSet() As DataSet
        GetDataSet = Nothing

        Try
            ' When the checks fail, the method returns Nothing without touching the database.
            If CheckPar() = False Then GetDataSet = Nothing : Exit Function

            ' Only a closed connection is opened, and the property's string is re-applied first so
            ' the open uses the current value.
            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mDataSet = New DataSet

            ' A new adapter and command are created per call, and the command becomes the
            ' adapter's select command, so no setting from an earlier call carries over.
            Me.mP8DataAdapter = Activator.CreateInstance(Me.mTypeP8DataAdapter)
            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8DataAdapter.SelectCommand = Me.mP8Command
            Me.mP8DataAdapter.SelectCommand.CommandText = CommandText
            ' A timeout of 0 lets the statement run with no time limit.
            Me.mP8DataAdapter.SelectCommand.CommandTimeout = 0

            Me.mP8DataAdapter.Fill(mDataSet)

            ' The same command is reused to read the server's charset name. ExecuteScalar returns
            ' it, and OnConvertEncode takes it as the source encoding for the strings in the
            ' result.
            Me.mP8Command.CommandText = "Select db_property('charset')"

            'Me.mDataSet已经是返回集，且没有影响建立的连接，继续使用建立的连接Me.mP8Connection
            Me.mDataSet = Me.OnConvertEncode(Me.mDataSet, Me.mP8Command.ExecuteScalar())
            Return Me.mDataSet
        Catch ex As Exception
            ' Rethrows with the number, source and description the caught exception put on Err, so
            ' callers see the provider's message; Finally still closes the connection.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    Public Function GetDataTable() As DataTable
        GetDataTable = Nothing
        Try
            If CheckPar() = False Then GetDataTable = Nothing : Exit Function

            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mDataSet = New DataSet

            Me.mP8DataAdapter = Activator.CreateInstance(Me.mTypeP8DataAdapter)
            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8DataAdapter.SelectCommand = Me.mP8Command
            Me.mP8DataAdapter.SelectCommand.CommandText = CommandText
            Me.mP8DataAdapter.SelectCommand.CommandTimeout = 0

            Me.mP8DataAdapter.Fill(mDataSet)

            ' Only the first table is returned. A statement that yields no result set leaves the
            ' initial Nothing.
            If Me.mDataSet.Tables.Count > 0 Then
                GetDataTable = Me.mDataSet.Tables(0)
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    Function GetRowCount() As Integer
        GetRowCount = -1

        Try
            ' Failed checks give 0 rather than the initial -1.
            If CheckPar() = False Then GetRowCount = 0 : Exit Function

            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8Command.CommandText = CommandText
            Me.mP8Command.CommandTimeout = 0

            ' The result is the affected-row count that ExecuteNonQuery reports for the statement,
            ' not a count of rows a query reads.
            GetRowCount = Me.mP8Command.ExecuteNonQuery()
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    Function GetValue() As Object
        GetValue = Nothing
        Try
            If CheckPar() = False Then GetValue = Nothing : Exit Function

            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8Command.CommandText = CommandText
            Me.mP8Command.CommandTimeout = 0

            ' ExecuteScalar gives the first column of the first row. Unlike GetDataSet's rows, the
            ' value is not passed through OnConvertEncode.
            GetValue = Me.mP8Command.ExecuteScalar()
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    Function GetValues() As ArrayList
        ' The result starts as an empty list and becomes Nothing only when CheckPar fails. A
        ' statement that yields no table or no rows returns the empty list.
        Dim mArr As New ArrayList : GetValues = mArr
        Try
            If CheckPar() = False Then GetValues = Nothing : Exit Function

            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mDataSet = New DataSet()

            Me.mP8DataAdapter = Activator.CreateInstance(Me.mTypeP8DataAdapter)
            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8DataAdapter.SelectCommand = Me.mP8Command
            Me.mP8DataAdapter.SelectCommand.CommandText = CommandText
            Me.mP8DataAdapter.SelectCommand.CommandTimeout = 0

            Me.mP8DataAdapter.Fill(mDataSet)
            ' The empty branches skip the loop when there is no table or no row.
            If IsNothing(mDataSet) Then
            ElseIf mDataSet.Tables.Count = 0 Then
            ElseIf mDataSet.Tables(0).Rows.Count = 0 Then
            Else
                Dim ic As Integer
                For ic = 0 To mDataSet.Tables(0).Rows.Count - 1
                    ' Only column 0 of each row in the first table is kept, in row order; rows
                    ' (1,'a') and (2,'b') give a list of 1 and 2.
                    mArr.Add(mDataSet.Tables(0).Rows(ic).Item(0))
                Next
            End If
            GetValues = mArr
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the statement with ExecuteScalar and drops the value, so it checks that the SQL
    ''' executes and also applies any change the SQL makes. An execution error is raised rather than
    ''' returned, so False comes back only from failed checks.
    ''' </summary>
    Function CheckSQL() As Boolean
        CheckSQL = False
        Try
            If CheckPar() = False Then CheckSQL = False : Exit Function

            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8Command.CommandText = CommandText
            Me.mP8Command.CommandTimeout = 0
            Me.mP8Command.ExecuteScalar()
            CheckSQL = True
        Catch ex As Exception
            CheckSQL = False
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Errors are not raised here. The result is an empty string on success, the exception message
    ''' on failure, and Nothing when CheckPar fails.
    ''' </summary>
    Function Exec() As String
        Exec = ""

        Try
            If CheckPar() = False Then Exec = Nothing : Exit Function

            If mP8Connection.State = ConnectionState.Closed Then
                Me.mP8Connection.ConnectionString = ConnectionString
                Me.mP8Connection.Open()
            End If

            Me.mP8Command = Activator.CreateInstance(Me.mTypeP8Command)

            Me.mP8Command.Connection = Me.mP8Connection
            Me.mP8Command.CommandText = CommandText
            Me.mP8Command.CommandTimeout = 0

            Me.mP8Command.ExecuteNonQuery()
        Catch ex As Exception
            Exec = ex.Message
        Finally
            If Not IsNothing(mP8Connection) AndAlso mP8Connection.State = ConnectionState.Open Then
                mP8Connection.Close()
            End If
        End Try
    End Function
#End Region

#Region "字符串转换"
    '对返回集、单一字符串进行编码转换
    Private Function OnConvertEncode(ByVal o As Object, ByVal sCharset As String, Optional ByVal sConvCharset As String = "") As Object
        ' A DataTable or DataSet is rewritten in place and returned; any other value that is not
        ' DBNull is treated as a string. Each string is turned into bytes with the encoding named
        ' by sConvCharset, or by sCharset when sConvCharset is empty, and those bytes are decoded
        ' as GB2312. If the source encoding maps each character to one byte, two characters that
        ' hold a GB2312 byte pair become one Chinese character.
        If o.GetType() Is GetType(DataTable) Then
            For ir As Integer = 0 To CType(o.Rows.Count - 1, Integer)
                For ic As Integer = 0 To o.Columns.Count - 1
                    ' Only non-null values in string columns are converted; other column types and
                    ' DBNull values stay as they are.
                    If o.Columns(ic).DataType Is GetType(String) And Not IsDBNull(o.Rows(ir).Item(ic)) Then
                        If Not sConvCharset = "" Then
                            o.Rows(ir).Item(ic) = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sConvCharset).GetBytes(o.Rows(ir).Item(ic)))
                        Else
                            o.Rows(ir).Item(ic) = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sCharset).GetBytes(o.Rows(ir).Item(ic)))
                        End If
                    End If
                Next
            Next
            ' AcceptChanges marks the rewritten rows as unchanged, so the conversion does not
            ' appear as pending edits.
            o.AcceptChanges()
        ElseIf o.GetType() Is GetType(DataSet) Then
            ' The table count is read from Me.mDataSet, which is the same object as o when
            ' GetDataSet is the caller.
            For it As Integer = 0 To CType(Me.mDataSet.Tables.Count - 1, Integer)
                For ir As Integer = 0 To o.Tables(it).Rows.Count - 1
                    For ic As Integer = 0 To o.Tables(it).Columns.Count - 1
                        If o.Tables(it).Columns(ic).DataType Is GetType(String) And Not IsDBNull(o.Tables(it).Rows(ir).Item(ic)) Then
                            If Not sConvCharset = "" Then
                                o.Tables(it).Rows(ir).Item(ic) = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sConvCharset).GetBytes(o.Tables(it).Rows(ir).Item(ic)))
                            Else
                                o.Tables(it).Rows(ir).Item(ic) = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sCharset).GetBytes(o.Tables(it).Rows(ir).Item(ic)))
                            End If
                        End If
                    Next
                Next
            Next
            o.AcceptChanges()
        Else
            ' A DBNull scalar is returned unchanged.
            If Not IsDBNull(o) Then
                If Not sConvCharset = "" Then
                    o = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sConvCharset).GetBytes(o))

                Else
                    o = System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(sCharset).GetBytes(o))

                End If
            End If
        End If

        Return o
    End Function

#End Region

End Class
