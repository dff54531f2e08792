Module UCDefines
    '
    '
    ' Define the control modes
    '
    Public Enum ControlModes
        CM_OFF = 0
        CM_ON
        CM_MANUAL
        CM_AUTO
    End Enum

    ''' <summary>
    ''' Sized from CM_AUTO, which gives 4 slots (0 to 3). A mode added after CM_AUTO also needs this
    ''' bound moved.
    ''' </summary>
    Public CtrlModes(UCDefines.ControlModes.CM_AUTO) As String
    '
    '
    ' Loop names
    '
    Public Enum LoopNames
        LP_NA = 0  'Not Assigned
        LP_TEMP    'Reactor, vessel temp controlled loop
        LP_AGIT    'Agitator
        LP_HUM     'Humidity controlled loop
        LP_O2      'O2 sensor
        LP_CO2     'CO2 sensor
    End Enum
    ''' <summary>
    ''' Has 16 slots (0 to 15), more than the LoopNames enum covers. Slots 6 to 12 have no enum
    ''' member, and 13 to 15 repeat "NA".
    ''' </summary>
    Public LpNames(15) As String
    '
    '
    ' Engineering Units
    '
    Public Enum Units
        UN_DEGC = 0    'Degrees centigrade
        UN_RPM = 1     'Rotations per minute
        UN_PCT = 2     'Percent
        UN_SLPM = 3    'Flow meter, standard liters per minute
    End Enum
    ''' <summary>
    ''' Has 4 slots, indexed by the Units enum.
    ''' </summary>
    Public LpUnits(3) As String

    '
    ' *****************************************************************************
    Public Sub InitStrings()
        ' Every clsCfgRdr constructor calls this, so repeated calls write the same values into the
        ' shared tables.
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
        LpNames(3) = "Humidity"
        LpNames(4) = "O2"
        LpNames(5) = "CO2"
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
