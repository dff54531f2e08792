''' <summary>
''' RevisionString holds the release number of the dialogs, shown by frmSelLoops.Revision.
''' </summary>
Module VersionTracking
    'Version 1.0.0.7
    '- Only loops with equipment are shown in the grid.

    Public RevisionString As String = "SelLoops Release 1.0.0.7"
End Module
