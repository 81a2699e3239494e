' Holds the connection and transaction that ClsRegionalLangImport shares across its methods, along
' with a logger. The logger appends timestamped entries to logs\<assembly name>_log.txt under the
' application's startup folder. When isError is set, the entry also names the form and procedure,
' and showAlert.exe is started with the message if it sits beside the program. When stoprun is
' set, the application exits afterwards.
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.IO


Module Modfunction
    Public connection As classConnection
    Public Transaction_Obj

    Public Sub WriteErrorLog(ByVal Msg As String, Optional ByVal isError As Boolean = False, Optional ByVal Formname As String = "", _
                             Optional ByVal methodname As String = "", Optional ByVal stoprun As Boolean = False)
        Try
            ' Any failure while logging or alerting is swallowed, so WriteErrorLog never throws
            ' into the caller's own Catch block.
            Try
                Dim asmName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Dim PathToLogFile As String = System.Windows.Forms.Application.StartupPath + "\logs\" & asmName & "_log.txt"
                Dim fileInf As FileInfo = New FileInfo(PathToLogFile)
                fileInf.Directory.Create()
                fileInf = Nothing
                Using writer As New IO.StreamWriter(System.IO.File.Open(PathToLogFile, FileMode.Append, FileAccess.Write))
                    Dim logMsg As New System.Text.StringBuilder
                    logMsg.AppendLine("Date : " & My.Computer.Clock.LocalTime.ToString)
                    If isError Then
                        logMsg.AppendLine("Form/Module :" & Formname & vbCrLf & "Procedure/Function : " & methodname)
                    End If
                    logMsg.AppendLine(Msg)
                    logMsg.AppendLine("*********************************************************")
                    logMsg.AppendLine()
                    writer.WriteLine(logMsg.ToString)
                End Using
                If isError Then
                    If IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\showAlert.exe") Then
                        ' Double quotes become single quotes and the whole text is wrapped in
                        ' quotes, so it reaches showAlert.exe as one argument: Bad "x" becomes
                        ' "Bad 'x'".
                        Msg = """" & Replace(Msg, """", "'") & """"
                        asmName = """" & asmName & """"
                        Shell(System.Windows.Forms.Application.StartupPath + "\showAlert.exe " & Msg & " " & asmName & " 1 1", AppWinStyle.MinimizedFocus)
                    End If
                End If
            Catch ex As Exception

            End Try
        Finally
            ' Kept in Finally so a stop request exits the application even when writing the log
            ' failed.
            If stoprun Then
                System.Windows.Forms.Application.Exit()
            End If
        End Try

    End Sub


End Module
