''' <summary>
''' Holds one public release-description string that any code in the project can read without
''' qualifying it by module name.
''' </summary>
Module RevisionTracking

''' <summary>
''' Declared as a variable rather than a constant, so any code can reassign it at run time.
''' </summary>
Public RevisionString As String = "ProgramView Release 1.0.0.6, October 6, 2009"

End Module
