' Stand-in for the Windows Script runtime's COM classes Scripting.FileSystemObject (with its
' TextStream) and Scripting.Dictionary, which can't be had here; the work is done with .NET.
' Members: those the callers use (App's exit cleanup DeleteFolder; p8Standard's text-standard
' collectors OpenTextFile/AtEndOfStream/ReadLine/Close; p8SAP frmSUNSQL's Dictionary items).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

<ProgId("Scripting.FileSystemObject")>
Public Class ScriptingFileSystemObject

    ''' <summary>
    ''' 打开文本文件读 (IOMode 1 = ForReading, 各调用处都这样打开); Create 为真时文件不存在即新建空文件。
    ''' Format: -1 Unicode, 0 与 -2 (系统缺省) 为系统的 ANSI 代码页 (Encoding.Default)。
    ''' </summary>
    Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Integer = 1, Optional ByVal Create As Boolean = False, Optional ByVal Format As Integer = 0) As ScriptingTextStream
        If IOMode <> 1 Then Throw New NotSupportedException("OpenTextFile: IOMode " & IOMode)
        If Create AndAlso Not File.Exists(FileName) Then File.WriteAllBytes(FileName, New Byte() {})
        Return New ScriptingTextStream(New StreamReader(FileName, If(Format = -1, Encoding.Unicode, Encoding.Default), False))
    End Function

    ''' <summary>删除文件夹及其中的一切; Force 为真时只读文件也删除 (先去掉只读属性)。</summary>
    Public Sub DeleteFolder(ByVal FolderSpec As String, Optional ByVal Force As Boolean = False)
        If Force Then
            For Each sFile As String In Directory.GetFiles(FolderSpec, "*", SearchOption.AllDirectories)
                File.SetAttributes(sFile, FileAttributes.Normal)
            Next
        End If
        Directory.Delete(FolderSpec, True)
    End Sub
End Class

Public Class ScriptingTextStream
    Private mReader As StreamReader

    Friend Sub New(ByVal r As StreamReader)
        mReader = r
    End Sub

    Public ReadOnly Property AtEndOfStream() As Boolean
        Get
            Return mReader.Peek() < 0
        End Get
    End Property

    ''' <summary>读一行 (不含行尾的 CR/LF)。</summary>
    Public Function ReadLine() As String
        If AtEndOfStream Then Throw New EndOfStreamException("输入超出了文件尾")
        Return mReader.ReadLine()
    End Function

    Public Sub Close()
        mReader.Close()
    End Sub
End Class

<ProgId("Scripting.Dictionary")>
Public Class ScriptingDictionary
    Private mItems As New Dictionary(Of Object, Object)

    ''' <summary>按键取值或赋值; 取一个没有的键时与 Scripting.Dictionary 一样加入该键, 值为空 (Nothing)。</summary>
    Default Public Property Item(ByVal Key As Object) As Object
        Get
            If Not mItems.ContainsKey(Key) Then mItems(Key) = Nothing
            Return mItems(Key)
        End Get
        Set(ByVal value As Object)
            mItems(Key) = value
        End Set
    End Property
End Class
