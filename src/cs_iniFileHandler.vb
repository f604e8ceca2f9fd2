' Reads and writes settings in an ini file through the Windows ANSI profile-string API, and
' appends lines to log files. IniPath gives the parent folder of the per-user local application
' data path; GetIniString, WriteIniString and LogAdd all build their paths on it. Keys go to the
' GENERAL section when no section is given.
Imports System.Text
Imports System.IO
Imports System.Windows.Forms

Public Class cs_IniFileHandler

    '文字列の読み込みAPI
    Public Declare Ansi Function GetPrivateProfileString _
        Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" _
        (ByVal lpAppName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    'バイト配列の読み込みAPI
    Public Declare Ansi Function GetPrivateProfileStringByByteArray _
        Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" _
        (ByVal lpAppName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, ByVal lpReturnedString As Byte(), _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    '整数の読み込みAPI
    Public Declare Ansi Function GetPrivateProfileInt _
        Lib "KERNEL32.DLL" Alias "GetPrivateProfileIntA" _
        (ByVal lpAppName As String, ByVal lpKeyName As String, _
        ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    '登録API
    Public Declare Ansi Function WritePrivateProfileString _
        Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" _
        (ByVal lpAppName As String, ByVal lpKeyName As String, _
        ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' File name only; IniPath supplies the folder on each call.
    ''' </summary>
    Public Shared iniFileName As String = "NetCamFinder.ini"


    ''' <summary>
    ''' Cuts LocalUserAppDataPath after its last backslash and keeps that backslash, so "...\A\B\C"
    ''' gives "...\A\B\", ready for a file name to be appended.
    ''' </summary>
    Public Shared Function IniPath() As String
        Dim strFilePath As String
        Dim intLen As Integer
        strFilePath = System.Windows.Forms.Application.LocalUserAppDataPath
        intLen = InStrRev(strFilePath, "\")
        strFilePath = Left(strFilePath, intLen)
        IniPath = strFilePath
    End Function

    Public Shared Function GetIniString(ByVal Keyname As String, _
                                  Optional ByVal Section As String = "") As String

        Dim buf As New StringBuilder(2048)
        Dim strSection As String = "GENERAL"
        Dim l As Integer
        Dim path As String = IniPath() & iniFileName

        If Len(Section) > 0 Then strSection = Section
        ' Returns the number of characters copied, without the terminating null, so Left trims the
        ' buffer; a missing key or file yields the empty default and thus "". Values are cut to
        ' fit the 2048-character buffer.
        l = GetPrivateProfileString(strSection, Keyname, "", buf, buf.Capacity, path)
        GetIniString = Left(buf.ToString, l)

    End Function

    Public Shared Sub WriteIniString(ByVal KeyName As String, ByVal str As String, _
                               Optional ByVal Section As String = "")

        Dim path As String = IniPath() & iniFileName
        Dim res As Integer
        Dim strSection As String = "GENERAL"

        If Len(Section) > 0 Then strSection = Section
        ' Writes to the same file and section rules that GetIniString reads.
        res = WritePrivateProfileString(strSection, KeyName, str, path)

    End Sub

    Public Shared Sub LogAdd(ByVal msg As String, ByVal LogFileName As String)

        ' The log folder sits beside the ini file and is created on demand; each message is
        ' appended as one CRLF-terminated Shift_JIS line, and errors in creating the folder or
        ' writing are swallowed.
        Dim logFolder As String = IniPath() & "log"
        Dim logPath As String = logFolder & "\" & LogFileName

        Dim enc As System.Text.Encoding
        enc = System.Text.Encoding.GetEncoding("shift_jis")

        Try
            If Not System.IO.Directory.Exists(logFolder) Then
                System.IO.Directory.CreateDirectory(logFolder)
            End If
            System.IO.File.AppendAllText(logPath, msg & vbCrLf, enc)
        Catch ex As Exception
        End Try

    End Sub

End Class
