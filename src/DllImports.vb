' Provides three groups of helpers: reading and writing INI settings through the Win32 ANSI
' profile functions, converting text to and from Base64, and pulling identity fields out of
' certificates that a UTM serves over HTTP. The certificate functions follow one pattern: pick a
' download path by comparing UTM_ver with "4.0.2", download the certificate to a file under
' GlobalRSAFolder, load it as an X509Certificate, scan the comma-separated subject for one field,
' then delete the file. Exceptions are caught inside each function and turned into fallback return
' values instead of reaching the caller.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Net

Module Module_INI


    ''' <summary>
    ''' Declared Ansi, so section, key, value and path are marshalled as single-byte strings in the
    ''' system ANSI code page.
    ''' </summary>
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' lpReturnedString is a preallocated buffer that the API fills in place, and the return value
    ''' is the number of characters copied, not counting the terminating null.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Decodes Base64 into bytes and reads those bytes as code page 1251 text; on bad input the
    ''' error is logged and 1 is returned, which reaches the caller as "1".
    ''' </summary>
    Public Function Base64Decoded(ByVal EncString As String) As String
        Try
            Dim DecodedBytes As Byte() = System.Convert.FromBase64String(EncString)
            Return Encoding.GetEncoding(1251).GetString(DecodedBytes)
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Encodes the UTF-8 bytes of the text, for example "A" gives "QQ==".
    ''' </summary>
    Public Function Base64Encoded(ByVal DecString As String) As String
        Try
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(DecString))
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Returns the value stored under Section and Param, or Nothing when the API copies no
    ''' characters, so a missing key and an empty value give the same result.
    ''' </summary>
    Public Function ReadIni(ByVal PathToIni As String, ByVal Section As String, ByVal Param As String) As String
        Try
            ' A buffer of 255 null characters is filled by the API; nSize must not exceed this
            ' length.
            Dim RetVal As String = Strings.StrDup(255, Chr(0))
            Dim RetLen As Integer = GetPrivateProfileString(Section, Param, "", RetVal, 255, PathToIni)
            ' Cuts off the unused null padding, so for a stored value "abc" RetLen is 3 and the
            ' result is "abc".
            If RetLen <> 0 Then RetVal = Strings.Left(RetVal, RetLen)
            ReadIni = RetVal
            If RetLen = 0 Then ReadIni = Nothing
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 after the write call and "" if an exception occurs; the result of
    ''' WritePrivateProfileString itself is not checked.
    ''' </summary>
    Public Function WriteIni(ByVal PathToIni As String, ByVal Section As String, ByVal Param As String, ByVal Obj As String)
        Try

            ' Makes sure the target file exists, as an empty file, before the profile API writes
            ' to it.
            If Not FileIO.FileSystem.FileExists(PathToIni) Then
                FileIO.FileSystem.WriteAllText(PathToIni, "", True, System.Text.Encoding.ASCII)
            End If
            WritePrivateProfileString(Section, Param, Obj, PathToIni)
            Return 1
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return ""
        End Try
    End Function
End Module
Public Module X_509_for_utm
    ''' <summary>
    ''' Returns the CN value from the subject of the RSA certificate, or "" when the download or
    ''' parsing fails or no CN is found.
    ''' </summary>
    Public Function GetCertDataFromUTM_RSA(ByVal URL_UTM As String, Optional ByVal SaveCRTsFIleName As String = "") As String
        Try
            Dim v() As String = {""}
            Dim s As String = ""

            Dim filepath As String = GlobalRSAFolder & "RSA.crt"
            Dim strHREF_Pattern As String = ""

            ' Versions at or above "4.0.2" in string comparison use the /api download path, and
            ' lower ones use the /info path with attachment=true.
            If UTM_ver >= "4.0.2" Then
                strHREF_Pattern = "/api/certificate/download/RSA"
            Else
                strHREF_Pattern = "/info/certificate/RSA?attachment=true"
            End If

            Dim WC As New WebClient
            ' Deletes any leftover file first so that the certificate loaded below is always the
            ' one just downloaded.
            If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
            WC.DownloadFile(URL_UTM & strHREF_Pattern, filepath)
            Dim certR As New System.Security.Cryptography.X509Certificates.X509Certificate(IO.File.ReadAllBytes(filepath))
            '
            v = certR.Subject.Split(",")
            Dim i As Integer
            For i = 0 To v.Length - 1
                v(i) = Trim(v(i))
                ' Only the first part that starts with "CN=" counts; for "CN=Shop, O=Org" the
                ' result is "Shop".
                If v(i).StartsWith("CN=") Then

                    s = v(i).Replace("CN=", "")

                    WC.Dispose()
                    ' удаляем сертификат
                    If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
                    Return s
                End If
            Next
            WC.Dispose()
            If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
            If s = "" Then

                Try
                    s = Module2.GetAtrib_Single(LocalHost & "/diagnosis", "CN")
                Catch ex As Exception
                    ErrorLog.ErrorLogWrite(ex)
                End Try
                Return ""
            Else
                Return s
            End If

        Catch ex As Exception
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\RSA.crt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\RSA.crt")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Does the same as the RSA version but uses the GOST certificate and its CN, and returns ""
    ''' when none is found.
    ''' </summary>
    Public Function GetCertDataFromUTM_CompanyName(ByVal URL_UTM As String, Optional ByVal SaveCRTsFIleName As String = "") As String
        Try
            Dim v() As String = {""}
            Dim s As String = ""

            Dim filepath As String = GlobalRSAFolder & "\GOST.crt"

            Dim strHREF_Pattern As String = ""

            If UTM_ver >= "4.0.2" Then
                strHREF_Pattern = "/api/certificate/download/GOST"
            Else
                strHREF_Pattern = "/info/certificate/GOST?attachment=true"
            End If

            Dim WC As New WebClient
            If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
            WC.DownloadFile(URL_UTM & strHREF_Pattern, filepath)
            Dim certR As New System.Security.Cryptography.X509Certificates.X509Certificate(IO.File.ReadAllBytes(filepath))
            '
            v = certR.Subject.Split(",")
            Dim i As Integer
            For i = 0 To v.Length - 1
                v(i) = Trim(v(i))
                If v(i).StartsWith("CN=") Then

                    s = v(i).Replace("CN=", "")

                    WC.Dispose()
                    ' удаляем сертификат
                    If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
                    Return s
                End If
            Next
            WC.Dispose()
            If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
            If s = "" Then
                Return ""
            Else
                Return s
            End If

        Catch ex As Exception
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\GOST.crt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\GOST.crt")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the INN read from the GOST certificate subject, taken from either the OID-named
    ''' field or the "ИНН=" field, whichever part comes first.
    ''' </summary>
    Public Function GetCertDataFromUTM_INN(ByVal URL_UTM As String, Optional ByVal SaveCRTsFIleName As String = "") As String
        Try
            Dim v() As String = {""}
            Dim s As String = ""
            Dim filepath As String = GlobalRSAFolder & "\GOST.crt"
            Dim strHREF_Pattern As String = ""

            If UTM_ver >= "4.0.2" Then
                strHREF_Pattern = "/api/certificate/download/GOST"
            Else
                strHREF_Pattern = "/info/certificate/GOST?attachment=true"
            End If

            Dim WC As New WebClient
            If FileIO.FileSystem.FileExists(filepath) Then FileIO.FileSystem.DeleteFile(filepath)
            ' Creates the folder before downloading, since DownloadFile does not create missing
            ' directories.
            If Not FileIO.FileSystem.DirectoryExists(GlobalRSAFolder) Then FileIO.FileSystem.CreateDirectory(GlobalRSAFolder)
            WC.DownloadFile(URL_UTM & strHREF_Pattern, filepath)
            Dim certR As New System.Security.Cryptography.X509Certificates.X509Certificate(IO.File.ReadAllBytes(filepath))
            '
            v = certR.Subject.Split(",")
            Dim i As Integer
            For i = 0 To v.Length - 1
                v(i) = Trim(v(i))
                If v(i).StartsWith("OID.1.2.643.3.131.1.1=") Then
                    s = v(i).Replace("OID.1.2.643.3.131.1.1=", "")

                    ' Removes one leading character per pass until CheckINN accepts the rest, for
                    ' example a padded value loses characters from the left until it passes.
                    While CheckINN(s) = False
                        s = Right(s, s.Length - 1)
                    End While

                    ' The file is deleted only when the trimmed value passes CheckINN, and the
                    ' value is returned in either case.
                    If CheckINN(s) = True Then
                        WC.Dispose()
                        ' удаляем сертификат
                        If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\GOST.crt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\GOST.crt")
                    End If
                    Return s
                ElseIf v(i).StartsWith("ИНН=") Then
                    s = v(i).Replace("ИНН=", "")

                    While CheckINN(s) = False
                        s = Right(s, s.Length - 1)
                    End While

                    If CheckINN(s) = True Then
                        WC.Dispose()
                        ' удаляем сертификат
                        If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\GOST.crt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\GOST.crt")
                    End If
                    Return s
                End If
            Next
            WC.Dispose()
            ' удаляем сертификат
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\GOST.crt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\GOST.crt")
            ' When no INN field is present, s is still "", and whether that passes CheckINN
            ' decides what comes back.
            If CheckINN(s) = True Then Return s Else Return ""

        Catch ex As Exception
            ' On any error the downloaded GOST file is removed and "" is returned without logging.
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\GOST.crt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\GOST.crt")
            Return ""
        End Try

    End Function
End Module
