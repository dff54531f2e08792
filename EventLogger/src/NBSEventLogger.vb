Imports System.IO

Namespace NbsEventLogger

    ''' <summary>
    ''' Event logger shared by the parts: appends one time-stamped line per event to its log file
    ''' when the event's level bit is set in FilterLevel. Every target writes to that file.
    ''' </summary>
    Public Class NBSEventLogger

        ''' <summary>Level bits: NONE=0,CRITICAL=1,ERR=2,WARNING=4,INFO=8,DEBUG=16,OTHER=32,ALL=255.</summary>
        Public Enum LogType
            NONE = 0
            CRITICAL = 1
            ERR = 2
            WARNING = 4
            INFO = 8
            DEBUG = 16
            OTHER = 32
            ALL = 255
            [Error] = ERR
            ErrorMsg = ERR
            LogError = ERR
            NBS_Error = ERR
            Information = INFO
            LT_INFO = INFO
            NOTIFY = INFO
            DebugMsg = DEBUG
            DETAIL = DEBUG
            TroubleShoot = DEBUG
        End Enum

        Public Enum LogTargets
            File = 1
            EventLog = 2
            All = 3
            LogFile = File
            LogFileOnly = File
        End Enum

        Private ReadOnly mPath As String
        Private ReadOnly mSource As String
        Private Shared ReadOnly FileLock As New Object

        Public Property FilterLevel As Integer = LogType.ALL

        Public Sub New(ByVal path As String, ByVal source As String)
            mPath = path
            mSource = source
        End Sub

        Public Sub LogEvent(ByVal type As LogType, ByVal target As LogTargets, ByVal message As String)
            If (FilterLevel And type) = 0 Then Return
            SyncLock FileLock
                File.AppendAllText(mPath, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}: {3}{4}", _
                    DateTime.Now, mSource, type, message, Environment.NewLine))
            End SyncLock
        End Sub
    End Class

End Namespace

Namespace QuavovexEventLogger
    ''' <summary>The same logger under the name that 004 and 013 use.</summary>
    Public Class QUAVOVEXEventLogger
        Inherits NbsEventLogger.NBSEventLogger
        Public Sub New(ByVal path As String, ByVal source As String)
            MyBase.New(path, source)
        End Sub
    End Class
End Namespace
