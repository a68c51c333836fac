' Writes timestamped log lines to the console, to per-web daily files and to LoggedMsg
' subscribers, filtered by a level table keyed on upper-cased web names. The single instance reads
' the home folder once when created, and LogOutput builds its folder and line from that and the
' current UTC date. LogOutputGeneric is shared and needs no instance: it rereads the home folder
' on each call and writes to a per-second file under a Log folder, which is why the constructor
' reports its own failures through it. Failures while building paths or writing are swallowed
' rather than passed to the caller.
Imports CTCommon

Public Class LogUtil
    Private Shared moInstance As LogUtil
    ''' <summary>
    ''' LogOutput looks keys up upper-cased, so entries must be stored under upper-case web names or
    ''' they are never found and that web logs at every level.
    ''' </summary>
    Private moLogLevelHT As Hashtable
    Private msRootDirectory As String
    Private msBaseDirectoryName As String
    ''' <summary>
    ''' Raised inside the instance lock after the file write, carrying the fully formatted line; a
    ''' handler's exception is swallowed, and a slow handler holds up every other LogOutput caller.
    ''' </summary>
    Public Event LoggedMsg(ByVal iLevel As Integer, ByVal sLogSource As String, ByVal iProcessID As Integer, ByVal sMessage As String)

    Private Sub New()
        Dim sSection As String = String.Empty
        Try

            moLogLevelHT = New Hashtable

            sSection = "Reading registry for base settings"
            Dim sMsg As String = String.Empty
            msRootDirectory = Common.GetCTMPHome(sMsg)

            sSection = "Determining log directory name"
            msRootDirectory = msRootDirectory.Trim
            ' The trailing backslash lets LogOutput append the web name directly, so C:\Home
            ' becomes C:\Home\ before C:\Home\[web]\log\ is built.
            If Not msRootDirectory.EndsWith("\") Then
                msRootDirectory = msRootDirectory & "\"
            End If
            msBaseDirectoryName = msRootDirectory

        Catch ex As Exception
            ' The shared writer is used because calling Instance from inside this constructor
            ' would start constructing again, as moInstance is still Nothing.
            LogUtil.LogOutputGeneric("Error instantiating LogUtil: " & sSection & "; " & ex.Message)
        End Try
    End Sub

    Public Shared ReadOnly Property Instance() As LogUtil
        Get
            SyncLock GetType(LogUtil)
                If moInstance Is Nothing Then
                    moInstance = New LogUtil
                End If
            End SyncLock
            Return moInstance
        End Get
    End Property

    ''' <summary>
    ''' Setting Nothing installs an empty table, so the lookup in LogOutput always has a table to
    ''' read.
    ''' </summary>
    Friend Property LogLevels() As Hashtable
        Get
            If moLogLevelHT Is Nothing Then
                moLogLevelHT = New Hashtable
            End If
            Return moLogLevelHT
        End Get
        Set(ByVal Value As Hashtable)
            If Value Is Nothing Then
                moLogLevelHT = New Hashtable
            Else
                moLogLevelHT = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' sLogSource must not be Nothing, because ToUpper runs before the Try. With the table holding
    ''' 2 for a web, levels 1 and 2 are written and 3 and 4 dropped; with no entry, the default of 4
    ''' lets all four through.
    ''' </summary>
    Public Sub LogOutput(ByVal iLevel As Integer, ByVal sLogSource As String, ByVal sMessage As String)
        'get output log level from site-specific hashtable
        Dim iOutputLvl As Integer = Constants.LogLevel.DetailedDebug
        If moLogLevelHT.Item(sLogSource.ToUpper) IsNot Nothing Then
            iOutputLvl = CType(moLogLevelHT.Item(sLogSource.ToUpper), Integer)
        End If
        If iLevel <= iOutputLvl Then
            Dim asMsg() As String
            Dim dNow As DateTime
            Dim sbMsg As System.Text.StringBuilder
            Dim sFilename As String
            Dim sDirname As String
            Dim sLevelText As String
            Dim sLogMsg As String
            Dim swLogFile As System.IO.StreamWriter
            Dim sSection As String = String.Empty

            Try
                sLogMsg = String.Empty

                'construct the directory name
                '"[base directory]\[web name]\log\[current date in yyyymmdd format](GMT)\"

                sSection = "Constructing directory name from current date"
                ' Date parts come from UTC, so the daily folder rolls over at midnight UTC;
                ' single-digit month and day get a leading zero, so month 3, day 7 give 0307 after
                ' the year.
                dNow = DateTime.Now.ToUniversalTime
                sDirname = dNow.Year
                If dNow.Month < 10 Then sDirname = sDirname & "0"
                sDirname = sDirname & dNow.Month
                If dNow.Day < 10 Then sDirname = sDirname & "0"
                sDirname = sDirname & dNow.Day
                sDirname = msBaseDirectoryName & sLogSource & "\" & Constants.LOGSUBDIR & "\" & sDirname & "\"

                'construct the log message
                '"[current GMT date] [current GMT time]|[level]|[PID]|[TID]|[message]"
                sSection = "Assembling message to be logged"
                sLevelText = String.Empty
                ' Clamping happens after the filter, so a level of 7 is written only where the
                ' table holds 7 or more and is then labelled Verbose, while 0 or less always
                ' passes and is labelled Error.
                If iLevel >= Constants.LogLevel.DetailedDebug Then iLevel = Constants.LogLevel.DetailedDebug
                If iLevel <= Constants.LogLevel.Errors Then iLevel = Constants.LogLevel.Errors
                Select Case iLevel
                    Case Constants.LogLevel.DetailedDebug
                        sLevelText = "Verbose"
                    Case Constants.LogLevel.Info
                        sLevelText = "Info"
                    Case Constants.LogLevel.Warnings
                        sLevelText = "Warn"
                    Case Else
                        sLevelText = "Error"
                End Select

                sbMsg = New System.Text.StringBuilder
                ' ToShortDateString and ToLongTimeString follow the current culture, so the
                ' timestamp layout depends on machine settings even though the value is UTC.
                sbMsg.Append(dNow.ToShortDateString & " " & dNow.ToLongTimeString)
                sbMsg.Append(Constants.DELIM1)
                sbMsg.Append(sLevelText)
                sbMsg.Append(Constants.DELIM1)
                sbMsg.Append(System.Diagnostics.Process.GetCurrentProcess.Id)
                sbMsg.Append(Constants.DELIM1)
                sbMsg.Append(System.Threading.Thread.CurrentThread.ManagedThreadId)
                sbMsg.Append(Constants.DELIM1)
                sbMsg.Append(sMessage)
                sLogMsg = sbMsg.ToString

                'ensure that the directory exists
                sSection = "Confirming that the current day's log directory has been created"
                ' A failed create is reported through LogOutputGeneric and the method carries on;
                ' the file open below then fails and is skipped, but the console line and the
                ' event still go out.
                Try
                    If Not System.IO.Directory.Exists(sDirname) Then
                        System.IO.Directory.CreateDirectory(sDirname)
                    End If
                Catch ex As Exception
                    LogUtil.LogOutputGeneric("Error creating directory: " & sDirname & "; " & ex.Message)
                End Try

                ' One lock on the instance serialises console, file and event output, so lines
                ' from different threads never interleave within a file.
                SyncLock Me

                    'log to the console
                    sSection = "Logging the message to the console"
                    Try
                        Console.WriteLine(sLogMsg)
                    Catch ex As Exception
                    End Try

                    'log to the log file
                    sSection = "Logging the message to the log file"
                    Try
                        ' Appends to Server_[pid].log in the day's folder, opening and closing it
                        ' per message so no handle stays open between calls.
                        swLogFile = New System.IO.StreamWriter(sDirname & "Server_" & CStr(System.Diagnostics.Process.GetCurrentProcess.Id) & ".log", True)
                        swLogFile.WriteLine(sLogMsg)
                        swLogFile.Close()
                        swLogFile.Dispose()
                    Catch ex As Exception
                        If swLogFile IsNot Nothing Then
                            Try
                                swLogFile.Close()
                                swLogFile.Dispose()
                            Catch ex2 As Exception

                            End Try
                        End If
                    End Try

                    'raise the log event
                    sSection = "Raising the log event"
                    Try
                        RaiseEvent LoggedMsg(iLevel, sLogSource, System.Diagnostics.Process.GetCurrentProcess.Id, sLogMsg)
                    Catch ex As Exception
                    End Try
                End SyncLock
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses neither the instance nor the level table, so every message is written whatever any
    ''' web's configured level.
    ''' </summary>
    Public Shared Sub LogOutputGeneric(ByVal sMessage As String)
        Dim sSection As String = String.Empty
        Try
            Dim dCurTime As System.DateTime
            Dim sb As System.Text.StringBuilder
            Dim sLogFileName As String
            Dim sLogDirName As String
            Dim swLogFile As System.IO.StreamWriter
            Dim sCurLogMsg As String = String.Empty
            Dim sRegMsg As String = String.Empty
            Dim sRootDirName As String = Common.GetCTMPHome(sRegMsg)

            'determine directory name
            sSection = "Determining log directory name"
            sRootDirName = sRootDirName.Trim
            If Not sRootDirName.EndsWith("\") Then
                sRootDirName = sRootDirName & "\"
            End If

            'construct the directory name
            '"[root directory]\Log\[YYYY][MM][DD]\"

            sSection = "Constructing directory name from current date"
            ' Only the message timestamp is UTC; the folder and file names use local time from
            ' Now, so near midnight the line and its folder can name different days.
            dCurTime = Now.ToUniversalTime
            sLogDirName = Now.Year
            If Now.Month < 10 Then sLogDirName = sLogDirName & "0"
            sLogDirName = sLogDirName & Now.Month
            If Now.Day < 10 Then sLogDirName = sLogDirName & "0"
            sLogDirName = sLogDirName & Now.Day
            sLogDirName = sRootDirName & "Log\" & sLogDirName & "\"

            'construct the log message
            '[current GMT date and time]{GMT}|[PID]|[TID]|[message]

            sSection = "Assembling message to be logged"
            sb = New System.Text.StringBuilder
            sb.Append(dCurTime.ToShortDateString & " " & dCurTime.ToLongTimeString)
            sb.Append(Constants.DELIM1)
            sb.Append(System.Diagnostics.Process.GetCurrentProcess.Id)
            sb.Append(Constants.DELIM1)
            sb.Append(System.Threading.Thread.CurrentThread.ManagedThreadId)
            sb.Append(Constants.DELIM1)
            sb.Append(sMessage)
            sCurLogMsg = sb.ToString

            'determine filename
            'YYYYMMDDHHMMSS_pid.log

            sSection = "Constructing file name from current date"
            dCurTime = Now.ToUniversalTime
            ' The file name is local yyyyMMddHHmmss plus _pid, so 9:05:03 ends in 090503_[pid];
            ' each new second starts a new file, and calls within one second append to the same
            ' one.
            sLogFileName = Now.Year
            If Now.Month < 10 Then sLogFileName = sLogFileName & "0"
            sLogFileName = sLogFileName & Now.Month
            If Now.Day < 10 Then sLogFileName = sLogFileName & "0"
            sLogFileName = sLogFileName & Now.Day
            If Now.Hour < 10 Then sLogFileName = sLogFileName & "0"
            sLogFileName = sLogFileName & Now.Hour
            If Now.Minute < 10 Then sLogFileName = sLogFileName & "0"
            sLogFileName = sLogFileName & Now.Minute
            If Now.Second < 10 Then sLogFileName = sLogFileName & "0"
            sLogFileName = sLogFileName & Now.Second
            sLogFileName = sLogFileName & "_" & System.Diagnostics.Process.GetCurrentProcess.Id

            'ensure that the directory exists
            sSection = "Confirming that the current day's log directory has been created"
            Try
                If Not System.IO.Directory.Exists(sLogDirName) Then
                    System.IO.Directory.CreateDirectory(sLogDirName)
                End If
            Catch ex As Exception
                'don't care
            End Try

            'log to the console
            sSection = "Logging the message to the console"
            Try
                Console.WriteLine(sCurLogMsg)
            Catch ex As Exception
            End Try

            'log to the log file
            sSection = "Logging the message to the log file"
            Try
                swLogFile = New System.IO.StreamWriter(sLogDirName & sLogFileName & ".log", True)
                swLogFile.WriteLine(sCurLogMsg)
                swLogFile.Close()
                swLogFile.Dispose()
            Catch ex As Exception
                If swLogFile IsNot Nothing Then
                    Try
                        swLogFile.Close()
                        swLogFile.Dispose()
                    Catch ex2 As Exception

                    End Try
                End If
            End Try
        Catch
        End Try
    End Sub

End Class
