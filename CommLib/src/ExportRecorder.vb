''' <summary>
''' Wraps either a data reader or a row enumerator behind one record interface so export code can
''' walk both the same way. The type flag from the constructor decides which late-bound calls
''' Current, HasRows and MoveNext make on the stored object: reader mode returns the reader itself
''' as the record, and enumerator mode returns its current item.
''' </summary>
Public Class ExportRecorder
    Implements IExportRecorder
    Private mRec As [Object]
    Private mType As RecType
    Public Sub New(ByVal rec As [Object], ByVal iType As RecType)
        mRec = rec
        mType = iType
    End Sub
    Public Enum RecType
        iDbDataReader = 0
        iDataRowReader = 1
    End Enum
    Public ReadOnly Property ERType() As ExportRecorder.RecType
        Get
            Return mType
        End Get
    End Property
    Public ReadOnly Property Current() As [Object] Implements IExportRecorder.Current
        Get
            If mType = RecType.iDbDataReader Then
                Return mRec
            ElseIf mType = RecType.iDataRowReader Then
                ' Only valid after MoveNext has returned True, as with any enumerator.
                Return mRec.Current
            Else
                Return Nothing
            End If
        End Get
    End Property
    Private mTemp() As Object
    Public Function HasRows() As Boolean Implements IExportRecorder.HasRows
        If mType = RecType.iDbDataReader Then
            Return mRec.HasRows
        ElseIf mType = RecType.iDataRowReader Then
            ' Probing advances the enumerator and then resets it, so call this before iterating; a
            ' call mid-loop rewinds to the start.
            Dim bReturn As Boolean = mRec.MoveNext
            CType(mRec, IEnumerator).Reset()
            Return bReturn
        End If
    End Function
    Public Function MoveNext() As Boolean Implements IExportRecorder.MoveNext
        If mType = RecType.iDbDataReader Then
            Return mRec.Read
        ElseIf mType = RecType.iDataRowReader Then
            Return mRec.MoveNext
        Else

        End If
    End Function
End Class
