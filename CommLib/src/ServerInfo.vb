' Plain holder for a server's name, host, instance and port, with every value read and written
' through properties that do no checking. The constructor sets the three strings to empty, so they
' never read as Nothing before they are assigned. The port keeps the Integer default of 0 until it
' is set.
Imports System
Public Class ServerInfo
    Private mServerName, mHost, mInstance As String
    ''' <summary>
    ''' Stored as given, with no range check.
    ''' </summary>
    Private mPort As Integer
    Public Sub New()
        mServerName = ""
        mHost = ""
        mInstance = ""
    End Sub

    Public Property ServerName() As String
        Get
            Return mServerName
        End Get
        Set(ByVal value As String)
            mServerName = value
        End Set
    End Property

    Public Property Host() As String
        Get
            Return mHost
        End Get
        Set(ByVal value As String)
            mHost = value
        End Set
    End Property

    Public Property Instance() As String
        Get
            Return mInstance
        End Get
        Set(ByVal value As String)
            mInstance = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return mPort
        End Get
        Set(ByVal value As Integer)
            mPort = value
        End Set
    End Property
End Class
