''' <summary>
''' Module-level logger fields; SybetraComm keeps its own oLogger and never reads these.
''' </summary>
Module Module1
  Public Logger As NbsEventLogger.NBSEventLogger
  Public LogType As NbsEventLogger.NBSEventLogger.LogType
  Public LogTargets As NbsEventLogger.NBSEventLogger.LogTargets
End Module
