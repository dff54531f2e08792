Option Strict On
Option Explicit On

''' <summary>
''' Release history is listed newest first; RevisionString holds the release number and date as one
''' public string.
''' </summary>
Module VersionTracking
    'Version 1.0.0.6
    '- Added ActiveFix wait after a write to Active tag.
    '
    'Version 1.0.0.5
    '- Correct tag with temperature units to read in Calculations.
    '
    'Version 1.0.0.4
    '- Compute rolling BagHouse temperature which is used in selecting Limestone rate in enhanced scrubber control.
    '
    'Version 1.0.0.3
    '- Changed to Native SQL Server Client provider to maintain compatibility with SQL Server 2000
    '
    'Version 1.0.0.2
    '- Added LivePollingInterval
    '

    Public RevisionString As String = "BCDataLogger Release 1.0.0.5, October 6, 2009"
End Module
