' Writes timestamped entries to two text logs kept in a "log" folder beside the executable: a
' general log and an exception log. LogInit must run first, because it fills the path fields that
' LogWrite and ErrorLogWrite write to. General entries are written only while IsLogWrite is set.
' Exception entries are attempted regardless, and if one fails the failure is routed to the
' general log. Each entry carries the product name, version and a RELEASE or DEBUG tag fixed at
' compile time.
Imports System.IO

Module ErrorLog
    Private LogDirectory As String = ""

    Public ErrorLogFile As String = ""
    Public LogFile As String = ""
    Public IsShowErrorsOnDEBUG As Boolean = False
    Public IsLogWrite As Boolean = False

    Public Sub LogInit()
        ' Any failure below is skipped silently and execution moves to the next statement, so the
        ' caller never sees an error from setup.
        On Error Resume Next
        '/Определение папки и файла лога
        Dim ParPath As String = FileIO.FileSystem.GetParentPath(Application.ExecutablePath)
        LogDirectory = ParPath & "\log\"
        ErrorLogFile = LogDirectory & Application.ProductName & "_ErrorLog.log"
        LogFile = LogDirectory & Application.ProductName & "_Log.log"
        '/Проверка наличия и создание папки и файла лога
        If Not (FileIO.FileSystem.DirectoryExists(LogDirectory)) Then
            FileIO.FileSystem.CreateDirectory(LogDirectory)
            FileIO.FileSystem.WriteAllText(ErrorLogFile, "[ " & Date.Now.ToString & " ] " &
                                  "(" & Application.ProductName & " " & Application.ProductVersion & ")" &
                                  " Лог-файл для записи ошибок начат" & vbNewLine &
                                  "_____________________________________________________________" & vbNewLine, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 when the line was written and 0 when logging is off or the write threw, so callers
    ''' can test the result without catching. Passing Append as False replaces the whole file with
    ''' this one line.
    ''' </summary>
    Public Function LogWrite(ByVal Message As String, Optional ByVal Append As Boolean = True) As Integer
        Dim ProductMode As String
        ProductMode = "RELEASE"
#If DEBUG Then
        ProductMode = "DEBUG"
#End If
        If IsLogWrite Then
            Try
                Dim Ident As String = "" & Application.ProductName & " " & Application.ProductVersion & " {" & ProductMode & "} "
                FileIO.FileSystem.WriteAllText(LogFile, "[ " & Date.Now.ToString & " ] " &
                                  "(" & Ident & ")" &
                                  " - " & Message & vbNewLine, Append)

                Return 1
            Catch ex As Exception
                Return 0
            End Try
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Unlike LogWrite, this does not check IsLogWrite. The entry holds message, type name, stack
    ''' trace and source on separate lines, each with a leading space, and ends with a separator
    ''' rule.
    ''' </summary>
    Public Sub ErrorLogWrite(ByVal excep As Exception)
        Dim ProductMode As String
        ProductMode = "RELEASE"


#If DEBUG Then
        ProductMode = "DEBUG"
#End If
        Try
            Dim Detail As String
            Detail = Space(1) & "Message: " & excep.Message & vbNewLine &
                            Space(1) & "GetType: " & excep.GetType.Name & vbNewLine &
                            Space(1) & "Stack Trace: " & excep.StackTrace & vbNewLine &
                            Space(1) & "Source: " & excep.Source.ToString
            Dim Ident As String = "" & Application.ProductName & " " & Application.ProductVersion & " {" & ProductMode & "} "
            FileIO.FileSystem.WriteAllText(ErrorLogFile, "[ " & Date.Now.ToString & " ] " &
                                  "(" & Ident & ") - " & vbNewLine &
                                  Detail & vbNewLine &
                                  "_____________________________________________________________" & vbNewLine, True)

        Catch ex As Exception
            ' When the error log cannot be written, the failure is sent to the general log
            ' instead, which is itself written only while IsLogWrite is set.
            LogWrite("Ошибка записи ошибки в лог! " & vbNewLine & ex.Message & " - " & vbNewLine & ex.StackTrace.ToString())
            Exit Sub
        End Try
    End Sub
    Friend Function ErrorLog_Version() As String
        Dim Month As String = "2"
        Dim Day As String = "1"
        Dim Hour As String = "5"
        Dim Minutes As String = "0"
        Return Month & "." & Day & "." & Hour & "." & Minutes
    End Function
End Module
