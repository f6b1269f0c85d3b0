Imports System
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Security.Cryptography
Imports System.Diagnostics

''' <summary>
''' Saves a DataSet as an encrypted file and loads it back. EncrptData writes the DataSet as XML
''' with its schema and encrypts it with Rijndael, and DecryptData reverses the process into a
''' DataSet the caller supplies. Both sides must use the same sKey, sIV and sEncoding, or the file
''' cannot be read back.
''' </summary>
Public Class clsEncrypt
    ''' <summary>
    ''' The key text is encoded with sEncoding and copied into a 32-byte buffer. A shorter key is
    ''' zero-padded, and a key that encodes to more than 32 bytes makes Array.Copy fail.
    ''' </summary>
    Public Shared sKey As String = "YOUR_ENCRYPTION_KEY"
    ''' <summary>
    ''' Decoded on every call; it must yield 16 bytes, the Rijndael default block size, or creating
    ''' the transform fails.
    ''' </summary>
    Public Shared sIV As String = "+ONKYOb1HbAOI+KG/Lzm/g=="
    Public Shared sEncoding As Encoding = Encoding.GetEncoding("UTF-8")
    Public Shared bEncrypt As Boolean = True
    '--------------
    Public Shared Sub DecryptData(ByVal vConfigData As System.Data.DataSet, ByVal sPath As String)
        On Error GoTo L0
        Dim byteIV As Byte() = Convert.FromBase64String(sIV)
        Dim byteKey As Byte() = sEncoding.GetBytes(sKey)
        Dim bytes(31) As Byte
        ' GetTempFileName creates an empty file on disk, so every exit path deletes it.
        Dim sTmp As String = Path.GetTempFileName
        Dim r As Rijndael
        Dim s As FileStream
        Dim cs As CryptoStream
        Dim icrypt As ICryptoTransform
        Dim reader As StreamReader
        If Not File.Exists(sPath) Then
            File.Delete(sTmp)
            Exit Sub
        End If
        s = File.OpenRead(sPath)
        r = Rijndael.Create
        Array.Copy(byteKey, 0, bytes, 0, byteKey.Length)
        icrypt = r.CreateDecryptor(bytes, byteIV)
        cs = New CryptoStream(s, icrypt, CryptoStreamMode.Read)
        reader = New StreamReader(cs, sEncoding)
        ' The decrypted text is copied line by line into the temp file because ReadXml loads from
        ' a path. SetData reopens the file in append mode for each line.
        While reader.Peek > -1
            SetData(sTmp, reader.ReadLine, True)
        End While
        reader.Close()
        cs.Flush()
        cs.Close()
        s.Close()
        vConfigData.ReadXml(sTmp)
        File.Delete(sTmp)
        Exit Sub
L0:
        Debug.WriteLine(Err.Description)
        If Not IsNothing(sTmp) Then File.Delete(sTmp)
        If Not IsNothing(s) Then s.Close()
        CloseQuietly(reader)
        CloseQuietly(cs)
    End Sub

    Private Shared Sub CloseQuietly(ByVal c As IDisposable)
        Try
            If Not IsNothing(c) Then c.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after the encrypted file has replaced sPath. On any error it cleans up and
    ''' returns iRet, which is False.
    ''' </summary>
    Public Shared Function EncrptData(ByVal vConfigData As System.Data.DataSet, ByVal sPath As String) As Boolean
        On Error GoTo L0

        Dim byteIV As Byte() = Convert.FromBase64String(sIV)
        Dim byteKey As Byte() = sEncoding.GetBytes(sKey)
        Dim bytes(31) As Byte

        Dim s As FileStream
        Dim cs As CryptoStream
        Dim writer As StreamWriter
        Dim r As Rijndael
        Dim iRet As Boolean
        Dim sData As String
        Dim icrypt As ICryptoTransform
        Dim sTmp As String = Path.GetTempFileName
        Dim sXml As String = Path.GetTempFileName

        ' WriteSchema is used so that ReadXml in DecryptData can restore the table structure and
        ' column types.
        vConfigData.WriteXml(sXml, XmlWriteMode.WriteSchema)
        If Not File.Exists(sXml) Then Return False
        iRet = False
        sData = GetData(sXml)
        ' Encrypting into a temp file first means a failure partway through leaves any existing
        ' file at sPath intact.
        s = File.Open(sTmp, FileMode.OpenOrCreate)
        r = Rijndael.Create
        Array.Copy(byteKey, 0, bytes, 0, byteKey.Length)

        icrypt = r.CreateEncryptor(bytes, byteIV)
        cs = New CryptoStream(s, icrypt, CryptoStreamMode.Write)
        writer = New StreamWriter(cs, sEncoding)
        writer.WriteLine(sData)
        writer.Flush()
        ' Closing the writer also closes the CryptoStream, which writes the final padded block;
        ' the ciphertext is incomplete until then.
        writer.Close()
        cs.Flush()
        cs.Close()
        s.Close()

        File.Copy(sTmp, sPath, True)
        File.Delete(sTmp)
        File.Delete(sXml)
        Return True
L0:
        Debug.WriteLine(Err.Description)
        If Not IsNothing(writer) Then writer.Close()
        If Not IsNothing(cs) Then cs.Close()
        If Not IsNothing(s) Then s.Close()
        If Not IsNothing(sTmp) Then File.Delete(sTmp)
        If Not IsNothing(sXml) Then File.Delete(sXml)
        Return iRet
    End Function

    Private Shared Function GetData(ByVal sPath As String) As String
        Dim reader As StreamReader
        Dim sData As String
        reader = New StreamReader(sPath, sEncoding)
        sData = reader.ReadToEnd
        reader.Close()
        sData = sData
        Return sData
    End Function

    ''' <summary>
    ''' Writes str followed by a newline, either appending to the file or overwriting it, and always
    ''' returns True when no exception occurs.
    ''' </summary>
    Private Shared Function SetData(ByVal sPath As String, ByVal str As String, ByVal bAppend As Boolean) As Boolean
        Dim w As StreamWriter
        w = New StreamWriter(sPath, bAppend, sEncoding)
        w.WriteLine(str)
        w.Flush()
        w.Close()
        w.Dispose()
        Return True
    End Function
End Class
