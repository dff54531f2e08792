' Holds the device configuration as a table of MAXDEVICES slots, filled from an XML file and
' looked up by name, plus the shared log kept under the user's documents folder. ReadXMLFile
' empties the table, reads the file in one forward pass, and ends with no slot left as Nothing.
' Device elements create slots, and later Dev and Loop elements fill them in using indices carried
' over from earlier elements. CreateLogDir is the only shown code that assigns Logger, so it must
' run before anything logs.
Imports System.IO
Imports System.Xml

Imports LorneRio

Module DalnoVanCfg

    Public Const MAXDEVICES As Integer = 32
    Public Const MAXPORTS As Integer = 16
    Public Const MAXPERPORT As Integer = 1

    ''' <summary>
    ''' Slot n holds device number n+1 from the file, so "Dev1" lands in slot 0. The upper bound
    ''' MAXDEVICES - 1 gives exactly MAXDEVICES slots, indices 0 to 31.
    ''' </summary>
    Public Devices(MAXDEVICES - 1) As clsDalnoVanConfig

    Public bDirty As Boolean
    ''' <summary>
    ''' Set at the end of ReadXMLFile only when the file exists; a missing file leaves the earlier
    ''' value in place.
    ''' </summary>
    Public ConfigFileVersion As String

    Public Logger As NbsEventLogger.NBSEventLogger
    Public SearchCommIndex As Integer = 0
    Public SearchProtocol As Integer = 0
    Public RefreshCount As Long = 0

    Public Sub CreateLogDir()
        Dim _folder As String
        _folder = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\IncubatorOPC"
        If System.IO.Directory.Exists(_folder) = False Then
            System.IO.Directory.CreateDirectory(_folder)
        End If
        ' The folder is created first, so the log file has a directory to go in.
        Logger = New NbsEventLogger.NBSEventLogger(_folder + "\NbsIncubatorOPC.log", "Incubator Opc ")
        Logger.FilterLevel = NbsEventLogger.NBSEventLogger.LogType.NBS_Error
    End Sub

	Public Function GetControllerByName(ByVal Name As String) As clsDalnoVanConfig
		Dim i As Integer
		For i = 0 To MAXDEVICES - 1
			' And evaluates both sides, so every slot must hold an object. The lowest matching
			' slot wins when two devices share a name, and Nothing comes back when none match.
			If (Devices(i).Name = Name) And (Devices(i).DevID <> "none") Then
				Return Devices(i)
			End If
		Next i
		Return Nothing
	End Function

    ''' <summary>
    ''' Context lives in plain variables rather than a tree. node is the name of the last start
    ''' element without attributes, and each element with attributes is read against it, taking its
    ''' first attribute value as a key and its second as the value. EndElement is not handled, so
    ''' node stays set until the next attribute-less element.
    ''' </summary>
    Public Sub ReadXMLFile(ByVal FileName As String)
        Dim node As String = ""
        Dim version As String = ""
        ' Carries over between elements: a Loop applies to the device index last set, by a Dev
        ' element or, failing that, by the last DEVICELIST entry.
        Dim nThisDev As Integer = 0
        Dim nThisLoop As Integer = -1
        Dim tempstring As String
        Dim LoopName As String = ""

        tempstring = ""

        Dim tmpUnits As String = ""
        Dim tmpWriteable As Boolean = False

        Dim i As Integer
        ' Clearing every slot means no entry from an earlier read survives.
        For i = 0 To MAXDEVICES - 1
            Devices(i) = Nothing
        Next i

        ' A missing file is not an error: every slot becomes "none" and ConfigFileVersion keeps
        ' its old value.
        If System.IO.File.Exists(FileName) = False Then
            For i = 0 To MAXDEVICES - 1
                Devices(i) = New clsDalnoVanConfig("none")
            Next i
            Exit Sub
        End If

        Dim reader As XmlTextReader = Nothing
        Try
            reader = New XmlTextReader(FileName)
            ' With no resolver, external DTDs and entities are not fetched.
            reader.XmlResolver = Nothing
            Do While (reader.Read())

                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        If reader.HasAttributes = True Then
                            If node = "SYSCONFIG" Then
                                ' version info from the configuration file.
                                If reader(0) = "date" Then
                                    ' date sets the text and version puts itself in front, so date
                                    ' "D" then version "2" gives "2  D"; if version comes first, a
                                    ' later date overwrites it.
                                    version = reader(1)
                                ElseIf reader(0) = "version" Then
                                    version = reader(1) & "  " & version
                                End If

                            ElseIf node = "DEVICELIST" Then
                                ' config for an attached device on a specific comm port
                                If IsNumeric(reader(0)) = True Then
                                    ' Only entries with a numeric first value count, and the
                                    ' second must be "Dev" plus a number: "Dev3" gives slot 2 and
                                    ' IDNum 2. A suffix CInt cannot convert, as in "DevX", throws
                                    ' and ends the parse through the Catch.
                                    tempstring = reader(1)
                                    If Left(tempstring, 3) = "Dev" Then
                                        nThisDev = CInt(Right(tempstring, Len(tempstring) - 3)) - 1
                                        If (nThisDev >= 0) And (nThisDev < DalnoVanCfg.MAXDEVICES) Then
                                            Devices(nThisDev) = New clsDalnoVanConfig(reader(1))
                                            Devices(nThisDev).IDNum = nThisDev
                                        End If
                                    End If
                                End If

                            ElseIf Left(node, 3) = "Dev" Then
                                ' config for an attached device on a specific comm port
                                tempstring = Right(node, Len(node) - 3)
                                ' A suffix that is not numeric gives -1, which also makes the Loop
                                ' elements that follow be skipped.
                                If IsNumeric(tempstring) = True Then nThisDev = CInt(tempstring) - 1 Else nThisDev = -1
                                If (nThisDev >= 0) And (nThisDev < DalnoVanCfg.MAXDEVICES) Then
                                    ' Attributes apply only to a slot already created from
                                    ' DEVICELIST; idnum here replaces the zero-based index stored
                                    ' there.
                                    If Devices(nThisDev) IsNot Nothing Then
                                        If reader(0) = "name" Then
                                            Devices(nThisDev).Name = reader(1)
                                        ElseIf reader(0) = "port" Then
                                            Devices(nThisDev).Port = reader(1)
                                        ElseIf reader(0) = "idnum" Then
                                            Devices(nThisDev).IDNum = CInt(reader(1))
                                        End If
                                    End If
                                End If
                            ElseIf Left(node, 4) = "Loop" Then
                                'we are configuring a control loop on the current device
                                tempstring = Right(node, Len(node) - 4)
                                If IsNumeric(tempstring) = True Then nThisLoop = CInt(tempstring) - 1 Else nThisLoop = -1
                                ' Loop1 to Loop4 map to 0 to 3; any other number drops the
                                ' element's attributes, name and units included.
                                If (nThisLoop >= 0) And (nThisLoop < 4) Then
                                    If reader(0) = "name" Then
                                        LoopName = reader(1)
                                    ElseIf reader(0) = "units" Then
                                        tmpUnits = reader(1)
                                    ElseIf reader(0) = "writeable" Then
                                        If UCase(reader(1)) = "TRUE" Then
                                            tmpWriteable = True
                                        Else
                                            tmpWriteable = False
                                        End If
                                        ' A loop is stored only when its writeable entry is read,
                                        ' so name and units must come before it. A name or units
                                        ' not restated carry over from the previous loop. Loops
                                        ' of a device not listed, or out of range, are skipped.
                                        If (nThisDev >= 0) AndAlso (nThisDev < DalnoVanCfg.MAXDEVICES) AndAlso Devices(nThisDev) IsNot Nothing Then
                                            Devices(nThisDev).AddLoop(nThisLoop, LoopName, tmpUnits, tmpWriteable)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' keep track of the current node
                            node = reader.Name
                        End If


                    ' Text, CDATA, processing instructions, a DOCTYPE and entity references are
                    ' not read as config; each one shows a message box, which holds up the read
                    ' until it is dismissed.
                    Case XmlNodeType.Text
                        MsgBox("Text: " + reader.Value)

                    Case XmlNodeType.CDATA
                        MsgBox("CDATA: " + reader.Value)

                    Case XmlNodeType.ProcessingInstruction
                        MsgBox("Inst: " + reader.Name + ", " + reader.Value)

                    Case XmlNodeType.Comment
                        'do nothing for now...
                    Case XmlNodeType.XmlDeclaration
                        ' do nothing for now...
                    Case XmlNodeType.Document
                        ' do nothing for now..
                    Case XmlNodeType.DocumentType
                        MsgBox("Document Type: " + reader.Name + ", " + reader.Value)
                    Case XmlNodeType.EntityReference
                        MsgBox("EntityRef: " + reader.Name)
                End Select
            Loop

            reader.Close()
        Catch ex As Exception
            ' Closed here too, since the reader is not owned by a Using block.
            If reader IsNot Nothing Then reader.Close()
            MsgBox("An error occurred while reading " & FileName & ": " & ex.Message, MsgBoxStyle.Critical, "XML File read error")
        End Try
        ' Set even after the Catch ran, so it then holds whatever version text was read before the
        ' error.
        ConfigFileVersion = version

        ' Any slot still empty, whether unlisted, out of range, or left after a parse error ended
        ' the Try (told in a message box), gets a "none" entry. GetControllerByName reads every
        ' slot without a null check, so ReadXMLFile must run first.
        For i = 0 To MAXDEVICES - 1
            If Devices(i) Is Nothing Then
                Devices(i) = New clsDalnoVanConfig("none")
            End If
        Next i

    End Sub


End Module
