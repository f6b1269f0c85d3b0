' Holds one menu entry as plain properties: ID, name, parent ID, level, detail flag, class, three
' numeric IDs, a collection format string and a configuration DataSet. No property validates or
' derives anything, and each getter returns what its setter stored.
Imports System.Data

Public Class clsMenu

    ''' <summary>
    ''' Collection granularities from year to period, numbered 0 to 3.
    ''' </summary>
    Public Enum eCollectFormat
        Year = 0
        Quarter = 1
        Month = 2
        Period = 3
    End Enum

    ''' <summary>
    ''' String fields start as empty strings and numeric ones as 0, so a new instance reads as
    ''' blank; mfCollectFormat and mConfigData start as Nothing.
    ''' </summary>
    Dim mfID As String = ""
    Dim mfName As String = ""
    Dim mfParent As String = ""
    Private mfLevel As Double = 0
    Private mfIsDetail As Double = 0
    Dim mfClass As String = ""
    Dim mfID1 As Double = 0
    Dim mfID2 As Double = 0
    Dim mfID3 As Double = 0
    Private mfCollectFormat As String  '保存采集格式
    Private mConfigData As Data.DataSet

    Public Property fID() As String
        Get
            Return mfID
        End Get
        Set(ByVal Value As String)
            mfID = Value
        End Set
    End Property
    Public Property fName() As String
        Get
            Return mfName
        End Get
        Set(ByVal Value As String)
            mfName = Value
        End Set
    End Property
    Public Property fParent() As String
        Get
            Return mfParent
        End Get
        Set(ByVal Value As String)
            mfParent = Value
        End Set
    End Property
    Public Property fLevel() As Double
        Get
            Return mfLevel
        End Get
        Set(ByVal Value As Double)
            mfLevel = Value
        End Set
    End Property
    Public Property fIsDetail() As Double
        Get
            Return mfIsDetail
        End Get
        Set(ByVal Value As Double)
            mfIsDetail = Value
        End Set
    End Property
    Public Property fClass() As String
        Get
            Return mfClass
        End Get
        Set(ByVal Value As String)
            mfClass = Value
        End Set
    End Property

    Public Property fID1() As Double
        Get
            Return mfID1
        End Get
        Set(ByVal Value As Double)
            mfID1 = Value
        End Set
    End Property

    Public Property fID2() As Double
        Get
            Return mfID2
        End Get
        Set(ByVal Value As Double)
            mfID2 = Value
        End Set
    End Property
    Public Property fID3() As Double
        Get
            Return mfID3
        End Get
        Set(ByVal Value As Double)
            mfID3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as free text rather than eCollectFormat, so nothing here limits it to the four enum
    ''' values.
    ''' </summary>
    Public Property fCollectFormat() As String
        Get
            Return mfCollectFormat
        End Get
        Set(ByVal value As String)
            mfCollectFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's DataSet reference itself, so changes made through either side
    ''' show on both.
    ''' </summary>
    Public Property fConfigData() As DataSet
        Get
            Return mConfigData
        End Get
        Set(ByVal value As Data.DataSet)
            mConfigData = value
        End Set
    End Property
End Class
