''' <summary>
''' Row-cursor contract: HasRows and MoveNext report availability, and Current returns the current
''' row as Object.
''' </summary>
Friend Interface IExportRecorder

    Function HasRows() As Boolean : Function MoveNext() As Boolean
    ReadOnly Property Current() As Object
End Interface
