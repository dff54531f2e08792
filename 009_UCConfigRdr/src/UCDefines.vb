' Module-level lookup tables of control-mode names, unit labels and loop names, filled by
' InitStrings and read by index through clsUnivController's properties; until InitStrings runs
' every slot is Nothing.
Option Explicit On
Option Strict On

Module UCDefines

    ''' <summary>
    ''' Bounds 3, 3 and 15 give four, four and sixteen slots.
    ''' </summary>
    Public CtrlModes(3) As String
    Public LpUnits(3) As String
    Public LpNames(15) As String

    Public Sub InitStrings()

        CtrlModes(0) = "Off"
        CtrlModes(1) = "On"
        CtrlModes(2) = "Manual"
        CtrlModes(3) = "Auto"

        LpUnits(0) = "DegC"
        LpUnits(1) = "RPM"
        LpUnits(2) = "%"
        LpUnits(3) = "SLPM"

        LpNames(0) = "NA"
        LpNames(1) = "Temp"
        LpNames(2) = "Agit"
        LpNames(3) = "CO2"
        LpNames(4) = "O2"
        LpNames(5) = "Humidity"
        LpNames(6) = "TempB"
        LpNames(7) = "TempC"
        LpNames(8) = "ChElem"
        LpNames(9) = "DrTemp"
        LpNames(10) = "DrElem"
        LpNames(11) = "BsTemp"
        LpNames(12) = "BsElem"
        LpNames(13) = "NA"
        LpNames(14) = "NA"
        LpNames(15) = "NA"


    End Sub

End Module
