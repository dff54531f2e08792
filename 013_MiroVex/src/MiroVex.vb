''' <summary>
''' Numbers the fields 0 to 4 in the same order as structDevice's string fields.
''' </summary>
Public Enum ColIndex As Integer
    Name = 0
    Port = 1
    Protocol = 2
    ID = 3
    Status = 4
End Enum

Public Structure structDevice
    Public Name As String
    Public Port As String
    Public Protocol As String
    Public ID As String
    Public Status As String
End Structure
