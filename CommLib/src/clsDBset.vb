''' <summary>
''' Plain holder of nine string values with no logic beyond storage. Every property is a direct
''' get/set over its own backing field, with no validation, trimming or change notification. Callers
''' fill and read the fields freely in any order.
''' </summary>
Public Class clsDBset
    ''' <summary>
    ''' Each backing field starts as "", so a new instance reads back empty strings rather than
    ''' Nothing until a caller assigns otherwise.
    ''' </summary>
    Private m_id As String = ""
    Private m_db As String = ""
    Private m_zt As String = ""
    ''' <summary>
    ''' The six numbered slots behave identically; nothing here ties them to particular meanings or
    ''' orders.
    ''' </summary>
    Private m_info1 As String = ""
    Private m_info2 As String = ""
    Private m_info3 As String = ""
    Private m_info4 As String = ""
    Private m_info5 As String = ""
    Private m_info6 As String = ""

    Public Property id() As String
        Get
            Return m_id
        End Get
        Set(ByVal value As String)
            ' The value is stored exactly as given, including Nothing, which would then be
            ' returned by the getter.
            m_id = value
        End Set
    End Property
    Public Property db() As String
        Get
            Return m_db
        End Get
        Set(ByVal value As String)
            m_db = value
        End Set
    End Property
    Public Property zt() As String
        Get
            Return m_zt
        End Get
        Set(ByVal value As String)
            m_zt = value
        End Set
    End Property
    Public Property info1() As String
        Get
            Return m_info1
        End Get
        Set(ByVal value As String)
            m_info1 = value
        End Set
    End Property
    Public Property info2() As String
        Get
            Return m_info2
        End Get
        Set(ByVal value As String)
            m_info2 = value
        End Set
    End Property
    Public Property info3() As String
        Get
            Return m_info3
        End Get
        Set(ByVal value As String)
            m_info3 = value
        End Set
    End Property
    Public Property info4() As String
        Get
            Return m_info4
        End Get
        Set(ByVal value As String)
            m_info4 = value
        End Set
    End Property
    Public Property info5() As String
        Get
            Return m_info5
        End Get
        Set(ByVal value As String)
            m_info5 = value
        End Set
    End Property
    Public Property info6() As String
        Get
            Return m_info6
        End Get
        Set(ByVal value As String)
            m_info6 = value
        End Set
    End Property
End Class
