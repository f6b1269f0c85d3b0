''' <summary>
''' 公共接口
''' </summary>
''' <remarks></remarks>
Public Interface IP8Common

    ''' <summary>
    ''' 获得当前菜单
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CurMenu() As clsMenu

End Interface
