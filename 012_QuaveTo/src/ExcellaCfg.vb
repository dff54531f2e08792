' Holds the shared Shaker configuration state: a fixed table of device configs, the file version
' string and the event logger. ReadXMLFile rebuilds the whole table from an XML file. By the time
' it returns, every slot holds an object, with a "none" placeholder where nothing was read.
' GetControllerByName reads each slot without a null check, so it needs ReadXMLFile to have run
' first. CreateLogDir sets Logger separately.
Option Strict Off
Option Explicit On

Imports ExcellaDriver
Imports NbsEventLogger
Imports System.Xml

Module ExcellaCfg

    Public Const MAXDEVICES = 32
    Public Const MAXPORTS = 16
    Public Const MAXPERPORT = 1

    Public bDirty As Boolean
    Public ConfigFileVersion As String

    ''' <summary>
    ''' The upper bound is MAXDEVICES - 1, so there are 32 slots, 0 to 31; slot n holds the device
    ''' named "Dev(n+1)".
    ''' </summary>
    Public Devices(MAXDEVICES - 1) As clsExcellaConfig

    Public Logger As NbsEventLogger.NBSEventLogger

    Public SearchCommIndex As Integer = 0
    Public SearchProtocol As Integer = 0
    Public RefreshCount As Long = 0

    Public Sub CreateLogDir()
        Dim sPath As String
        Dim LogString As String
        ' Builds the log path under the user's Documents folder, creating the ShakerOPC subfolder
        ' if it is missing.
        sPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        sPath = sPath & "\ShakerOPC"
        If Not IO.Directory.Exists(sPath) Then
            IO.Directory.CreateDirectory(sPath)
        End If
        LogString = sPath & "\NbsShakerOPC.log"
        Logger = New NbsEventLogger.NBSEventLogger(LogString, "Shaker Opc ")
        Logger.FilterLevel = NbsEventLogger.NBSEventLogger.LogType.LT_INFO
    End Sub

    Public Function GetControllerByName(ByVal Name As String) As clsExcellaConfig
        Dim i As Integer

        For i = 0 To MAXDEVICES - 1
            ' Matching is exact and case-sensitive, and the first matching slot wins. Placeholder
            ' slots are skipped by their "none" DevID, and both conditions are evaluated even when
            ' the name differs.
            If Devices(i).Name = Name And Devices(i).DevID <> "none" Then
                Return (Devices(i))
            End If
        Next
        Return Nothing
    End Function

    Public Sub ReadXMLFile(ByVal FileName As String)
        Dim reader As XmlTextReader = Nothing
        Dim CurName As String = ""
        Dim CurVersion As String = ""
        Dim CurDevice As Integer = 0
        Dim CurString As String = ""
        Dim i As Integer

        ' Clears the table so that, after parsing, a slot that is still Nothing marks a device the
        ' file never declared.
        For i = 0 To MAXDEVICES - 1
            Devices(i) = Nothing
        Next

        ' With no file, every slot becomes a placeholder and the method returns before
        ' ConfigFileVersion is assigned, so the previous version string stays.
        If (Not System.IO.File.Exists(FileName)) Then
            For i = 0 To MAXDEVICES - 1
                Devices(i) = New clsExcellaConfig("none")
            Next
            Exit Sub
        End If
        Try
            reader = New XmlTextReader(FileName)
            ' With no resolver, external DTDs and entities referenced by the file are not fetched.
            reader.XmlResolver = Nothing
            With reader
                Do While .Read()
                    Select Case .NodeType
                        Case XmlNodeType.Element
                            If (.HasAttributes) Then
                                ' An element with attributes is interpreted by CurName, the last
                                ' element seen without attributes, not by its own name. Item(0)
                                ' and Item(1) are the first and second attribute values.
                                If CurName = "SYSCONFIG" Then
                                    If .Item(0) = "date" Then
                                        CurVersion = .Item(1)
                                    ElseIf .Item(0) = "version" Then
                                        ' Order matters: date "D" then version "1.2" gives "1.2
                                        ' D". If version comes first, a later date replaces the
                                        ' whole string.
                                        CurVersion = .Item(1) & "  " & CurVersion
                                    End If
                                ElseIf CurName = "DEVICELIST" Then
                                    If (IsNumeric(.Item(0))) Then
                                        CurString = .Item(1)
                                        If (Left(CurString, 3) = "Dev") Then
                                            ' Device names are 1-based, so "Dev12" goes into slot
                                            ' 11. A non-numeric suffix throws, and the Catch ends
                                            ' parsing with the slots read so far, in a message box.
                                            CurDevice = CInt(Right(CurString, Len(CurString) - 3)) - 1
                                            If (CurDevice >= 0 And CurDevice < MAXDEVICES) Then
                                                Devices(CurDevice) = New clsExcellaConfig(.Item(1))
                                                Devices(CurDevice).IDNum = CurDevice
                                            End If
                                        End If
                                    End If
                                ElseIf Left(CurName, 3) = "Dev" Then
                                    ' A section such as "Dev3" edits slot 2, but only if a
                                    ' DEVICELIST entry created it; otherwise its attributes are
                                    ' ignored.
                                    CurString = Right(CurName, Len(CurName) - 3) 'gets rid of the word Dev
                                    If IsNumeric(CurString) Then
                                        CurDevice = CInt(CurString) - 1
                                    Else
                                        CurDevice = -1
                                    End If

                                    If CurDevice >= 0 And CurDevice < MAXDEVICES Then
                                        If (Not Devices(CurDevice) Is Nothing) Then 'should create a device already
                                            If .Item(0) = "name" Then
                                                Devices(CurDevice).Name = .Item(1)
                                            ElseIf .Item(0) = "port" Then
                                                Devices(CurDevice).Port = .Item(1)
                                            ElseIf .Item(0) = "idnum" Then
                                                ' A non-numeric idnum throws, and parsing stops at
                                                ' the Catch.
                                                Devices(CurDevice).IDNum = CInt(.Item(1))
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                CurName = .Name
                            End If
                        Case XmlNodeType.Text
                            ' These node kinds are shown to the user as message boxes while the
                            ' file is parsed. Comments and declarations pass silently.
                            MsgBox("Text: " + .Value)
                        Case XmlNodeType.CDATA
                            MsgBox("CDATA: " + .Value)
                        Case XmlNodeType.ProcessingInstruction
                            MsgBox("Inst: " + .Name + ", " + .Value)
                        Case XmlNodeType.Comment
                        Case XmlNodeType.XmlDeclaration
                        Case XmlNodeType.Document
                        Case XmlNodeType.DocumentType
                            MsgBox("Document Type: " + .Name + ", " + .Value)
                        Case XmlNodeType.EntityReference
                            MsgBox("EntityRef: " + .Name)

                    End Select
                Loop
                .Close()
            End With
        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            MsgBox("An error occurred while reading " & FileName & ": " & ex.Message, MsgBoxStyle.Critical, "XML File read error")
        End Try
        ' This also runs after a parse error, so it keeps the version read up to that point.
        ConfigFileVersion = CurVersion
        ' Fills each undeclared slot with a placeholder so that later lookups never meet Nothing.
        For i = 0 To MAXDEVICES - 1
            If Devices(i) Is Nothing Then
                Devices(i) = New clsExcellaConfig("none")
            End If
        Next
    End Sub

End Module
