Imports System.IO
Imports Xunit

Public Class EventLoggerTests

    <Fact>
    Public Sub LogEvent_KeepsLevelsInFilterAndDropsOthers()
        ' The logger writes its lines to this temporary file, and the test reads them back at the
        ' end.
        Dim path As String = IO.Path.GetTempFileName()
        Dim log As New QuavovexEventLogger.QUAVOVEXEventLogger(path, "TestSource")
        ' FilterLevel is a combination of level flags. The test expects messages at ErrorMsg and
        ' NOTIFY to pass it and messages at TroubleShoot to be dropped, so exactly two lines reach
        ' the file.
        log.FilterLevel = NbsEventLogger.NBSEventLogger.LogType.ERR Or NbsEventLogger.NBSEventLogger.LogType.INFO
        log.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.EventLog, "kept error")
        log.LogEvent(NbsEventLogger.NBSEventLogger.LogType.NOTIFY, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "kept notice")
        log.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.All, "dropped debug")
        Dim lines() As String = File.ReadAllLines(path)
        ' Lines appear in call order. The message sent only to the EventLog target still lands in
        ' the file, and each line carries the source name given to the constructor.
        Assert.Equal(2, lines.Length)
        Assert.Contains("TestSource", lines(0))
        Assert.Contains("kept error", lines(0))
        Assert.Contains("kept notice", lines(1))
    End Sub
End Class
