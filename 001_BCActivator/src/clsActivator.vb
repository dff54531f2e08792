''' <summary>
''' Issues license activation keys after confirming a product serial number and logging the
''' registration. Callers set the buyer, product, file and database properties, then call
''' CalculateActivationKey. That method first validates the serial against a spreadsheet or CSV
''' through ReadXLSFile. It then derives a 20-character key from an RC2 encryption of the
''' registration data. Unless TestMode is set, it records the registration through
''' clsDataConnection. Every failure returns an empty string, resets the tier to "Demo" and leaves a
''' message in ErrorDescription, so callers should read that property after each call.
''' </summary>
<ComClass(clsActivator.ClassId, clsActivator.InterfaceId, clsActivator.EventsId)> _
Public Class clsActivator

''' <summary>
''' Fixed COM identities for the class, its interface and its events; COM clients bind to these
''' GUIDs, so changing them breaks existing registrations.
''' </summary>
Public Const ClassId As String = "d385c334-0284-45b5-bacb-c073134be07a"
Public Const InterfaceId As String = "5f26ec39-1fd0-4375-b4a8-4d5febdcb6b3"
Public Const EventsId As String = "0d5d063d-f9f9-4f61-80fa-f18241809cb4"

    Private msProdNum As String = ""
    Private msSerNum As String = ""
    ''' <summary>
    ''' License tier, one of Demo, Silver, Gold or Platinum; it changes only through the
    ''' ProductNumber setter or on a failed activation.
    ''' </summary>
    Private msVersion As String = "Demo"
    Private msServerName As String = ""
    Private msDatabaseName As String = ""
    Private msDataTableName As String = ""

    Private msPreName As String = ""
    Private msFirstName As String = ""
    Private msLastName As String = ""
    Private msTitle As String = ""
    Private msOrganization As String = ""
    Private msAddress As String = ""
    Private msBldg As String = ""
    Private msDept As String = ""
    Private msCity As String = ""
    Private msState As String = ""
    Private msZip As String = ""
    Private msCountry As String = ""
    Private msPhone As String = ""
    Private msFax As String = ""
    Private msEMail As String = ""
    Private msLicense As String = ""
    Private msProductType As String = ""
    Private msIPAddr As String = ""

    Private msSpreadSheetFilePath As String = ""
    Private msSpreadsheetName As String = "Sheet1"
    Private msRegFilePath As String = ""
    Private msRegSheet As String = "Registrations"

    ''' <summary>
    ''' Rebuilt by each name setter rather than computed on read, so FullUserName and
    ''' ValidateRegistration see the last combination written.
    ''' </summary>
    Private msFullUserName As String = ""
    ''' <summary>
    ''' Reset at the start of each activation and overwritten by whichever check fails last.
    ''' </summary>
    Private msErrorDesc As String = ""

    Private msTestMode As Boolean = False

    Public Property ProductNumber() As String
        Get
            Return msProdNum
        End Get
        Set(ByVal Value As String)
            ' The tier is chosen case-insensitively, so "m1326-0010" also yields Gold; any number
            ' outside the three listed falls back to Demo, including an empty one.
            msProdNum = Value
            If UCase(msProdNum) = "M1326-0000" Then
                msVersion = "Silver"
            ElseIf UCase(msProdNum) = "M1326-0010" Then
                msVersion = "Gold"
            ElseIf UCase(msProdNum) = "M1326-0020" Then
                msVersion = "Platinum"
            Else
                msVersion = "Demo"
            End If
        End Set
    End Property
    Public Property SerialNumber() As String
        Get
            Return msSerNum
        End Get
        Set(ByVal Value As String)
            msSerNum = Value
        End Set
    End Property
    Public Property TestMode() As Boolean
        Get
            Return msTestMode
        End Get
        Set(ByVal Value As Boolean)
            msTestMode = Value
        End Set
    End Property
    Public ReadOnly Property LicenseVersion() As String
        Get
            Return msVersion
        End Get
    End Property
    Public Property SpreadsheetFilePath() As String
        Get
            Return msSpreadSheetFilePath
        End Get
        Set(ByVal Value As String)
            msSpreadSheetFilePath = Value
        End Set
    End Property
    Public Property SpreadsheetName() As String
        Get
            Return msSpreadsheetName
        End Get
        Set(ByVal Value As String)
            msSpreadsheetName = Value
        End Set
    End Property
    Public Property RegistrationFilePath() As String
        Get
            Return msRegFilePath
        End Get
        Set(ByVal Value As String)
            msRegFilePath = Value
        End Set
    End Property
    Public Property RegistrationSheetName() As String
        Get
            Return msRegSheet
        End Get
        Set(ByVal Value As String)
            msRegSheet = Value
        End Set
    End Property
    Public Property PreName() As String
        Get
            Return msPreName
        End Get
        Set(ByVal Value As String)
            msPreName = Value
            ' All three parts are joined with single spaces even when empty, so setting only
            ' FirstName "Ann" yields " Ann ".
            msFullUserName = msPreName & " " & msFirstName & " " & msLastName
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return msFirstName
        End Get
        Set(ByVal Value As String)
            msFirstName = Value
            msFullUserName = msPreName & " " & msFirstName & " " & msLastName
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return msLastName
        End Get
        Set(ByVal Value As String)
            msLastName = Value
            msFullUserName = msPreName & " " & msFirstName & " " & msLastName
        End Set
    End Property
    Public ReadOnly Property FullUserName() As String
        Get
            Return msFullUserName
        End Get
    End Property
    Public Property Title() As String
        Get
            Return msTitle
        End Get
        Set(ByVal Value As String)
            msTitle = Value
        End Set
    End Property
    Public Property Organization() As String
        Get
            Return msOrganization
        End Get
        Set(ByVal Value As String)
            msOrganization = Value
        End Set
    End Property
    Public Property Address() As String
        Get
            Return msAddress
        End Get
        Set(ByVal Value As String)
            msAddress = Value
        End Set
    End Property
    Public Property Building() As String
        Get
            Return msBldg
        End Get
        Set(ByVal Value As String)
            msBldg = Value
        End Set
    End Property
    Public Property City() As String
        Get
            Return msCity
        End Get
        Set(ByVal Value As String)
            msCity = Value
        End Set
    End Property
    Public Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property
    Public Property ZipCode() As String
        Get
            Return msZip
        End Get
        Set(ByVal Value As String)
            msZip = Value
        End Set
    End Property
    Public Property Country() As String
        Get
            Return msCountry
        End Get
        Set(ByVal Value As String)
            msCountry = Value
        End Set
    End Property
    Public Property PhoneNumber() As String
        Get
            Return msPhone
        End Get
        Set(ByVal Value As String)
            msPhone = Value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return msFax
        End Get
        Set(ByVal Value As String)
            msFax = Value
        End Set
    End Property
    Public Property eMailAddress() As String
        Get
            Return msEMail
        End Get
        Set(ByVal Value As String)
            msEMail = Value
        End Set
    End Property
    Public Property Department() As String
        Get
            Return msDept
        End Get
        Set(ByVal Value As String)
            msDept = Value
        End Set
    End Property
    Public Property ProductType() As String
        Get
            Return msProductType
        End Get
        Set(ByVal Value As String)
            msProductType = Value
        End Set
    End Property
    Public Property IPAddress() As String
        Get
            Return msIPAddr
        End Get
        Set(ByVal Value As String)
            msIPAddr = Value
        End Set
    End Property
    Public Property ServerName() As String
        Get
            Return msServerName
        End Get
        Set(ByVal Value As String)
            msServerName = Value
        End Set
    End Property
    Public Property DatabaseName() As String
        Get
            Return msDatabaseName
        End Get
        Set(ByVal Value As String)
            msDatabaseName = Value
        End Set
    End Property
    Public Property DataTableName() As String
        Get
            Return msDataTableName
        End Get
        Set(ByVal Value As String)
            msDataTableName = Value
        End Set
    End Property
    Public ReadOnly Property ErrorDescription() As String
        Get
            Return msErrorDesc
        End Get
    End Property
    ''' <summary>
    ''' Returns the activation key, or "" when the serial check or the registration step fails. It
    ''' also sets LicenseVersion and ErrorDescription as side effects.
    ''' </summary>
    Public Function CalculateActivationKey(ByVal RegistrationKey As String) As String
        Dim sActKey As String
        Dim crStream As System.Security.Cryptography.CryptoStream
        Dim cryptoKey() As Byte
        Dim cryptoIV() As Byte
        Dim myEncryptor As System.Security.Cryptography.ICryptoTransform
        Dim i As Integer
        Dim sKeyVal As String
        Dim arrKeyVal() As Byte
        Dim arrOutput() As Byte
        Dim actSize As Integer
        Dim msEncrypt As IO.MemoryStream
        Dim encProvContainer As System.Security.Cryptography.RC2CryptoServiceProvider
        Dim arrActKey() As Byte

        msErrorDesc = ""
        ' Validation may also set ProductNumber from the spreadsheet, which changes msVersion
        ' before it is mixed into the key below.
        If (ValidateSerialNumber() = False) Then
            msVersion = "Demo"
            Return ""
        End If

        ' For example, registration key "ab" with Gold, product "M1326-0010" and serial "123"
        ' gives "abGoldM1326-0010123ab". The tier, product and serial all change the resulting
        ' key.
        sKeyVal = RegistrationKey & msVersion & msProdNum & msSerNum & LCase(RegistrationKey)

        encProvContainer = New System.Security.Cryptography.RC2CryptoServiceProvider
        ' RC2 with a 128-bit key needs a 16-byte key and, at RC2's 8-byte block size, at least 8
        ' IV bytes; both ASCII strings supply 16 bytes.
        encProvContainer.KeySize = 128
        cryptoKey = System.Text.Encoding.ASCII.GetBytes("REPLACE_WITH_KEY")
        cryptoIV = System.Text.Encoding.ASCII.GetBytes("InitVect12345678")
        For i = 0 To 15
            ' ASCII encoding gives bytes of 0 to 127, so adding 128 stays within the 0 to 255
            ' range of a Byte.
            cryptoIV(i) = cryptoIV(i) + 128
        Next i

        myEncryptor = encProvContainer.CreateEncryptor(cryptoKey, cryptoIV)
        msEncrypt = New IO.MemoryStream
        crStream = New System.Security.Cryptography.CryptoStream(msEncrypt, myEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)

        arrActKey = System.Text.Encoding.ASCII.GetBytes(sKeyVal)
        crStream.Write(arrActKey, 0, arrActKey.Length)
        ' FlushFinalBlock writes the padded last block; without it the memory stream would miss
        ' the tail of the ciphertext.
        crStream.FlushFinalBlock()
        arrOutput = msEncrypt.ToArray()

        i = 0
        sActKey = ""
        ' The loop stops once 20 characters are collected or the cipher bytes run out. Only
        ' letters and digits are kept, so the key length depends on how many bytes fall in those
        ' ranges.
        While (Len(sActKey) < 20 And i < UBound(arrOutput))
            If (arrOutput(i) > 127) Then
                ' The high bit is dropped, so byte 225 becomes 97, which the lowercase branch
                ' below turns into "A".
                arrOutput(i) = arrOutput(i) - 128
            End If
            If (arrOutput(i) > 47 And arrOutput(i) < 58) Then
                sActKey = sActKey & Chr(arrOutput(i))
            ElseIf (arrOutput(i) > 64 And arrOutput(i) < 91) Then
                sActKey = sActKey & Chr(arrOutput(i))
            ElseIf (arrOutput(i) > 96 And arrOutput(i) < 123) Then
                ' Lowercase letters are shifted by 32 to uppercase, so the key only ever holds 0-9
                ' and A-Z.
                sActKey = sActKey & Chr(arrOutput(i) - 32)
            End If
            i = i + 1
        End While
        actSize = Len(sActKey)
        If (actSize < 20) Then
            ' A short key is padded by copying its own characters starting at the third. For
            ' example, 18 characters "ABCDEFGHIJKLMNOPQR" gain "C" then "D". With fewer than three
            ' characters, Mid returns "" and the key cannot grow.
            For i = 1 To 20 - actSize
                sActKey = sActKey & Mid(sActKey, i + 2, 1)
            Next i
        End If

        ' In TestMode the key is returned without any database check or write, and the success
        ' message is set anyway.
        If TestMode = False Then
            If (ValidateRegistration(sActKey) = False) Then
                msVersion = "Demo"
                Return ""
            End If
        End If
        msErrorDesc = "Registration and Activation completed successfully."
        Return sActKey

    End Function
    ''' <summary>
    ''' Returns True when the serial is a special access number or is found in the product
    ''' spreadsheet with a BioCommand product number. On a match it sets ProductNumber and therefore
    ''' the tier.
    ''' </summary>
    Private Function ValidateSerialNumber() As Boolean

        Dim NewProdName As String
        Dim dt As DataTable = Nothing
        Dim retryCount As Integer = 0
        Dim myRow() As DataRow
        Dim i As Integer

        ' A special access number skips the spreadsheet entirely, so the tier stays at whatever
        ' ProductNumber last set.
        If IsSpecialAccessNumber(msSerNum) Then
            Return True
        End If

        If IO.File.Exists(msSpreadSheetFilePath) Then
            ' The read is tried up to five times, with a 100 ms pause after each try, because
            ' ReadXLSFile returns Nothing on any OLE DB failure.
            While retryCount < 5 And dt Is Nothing
                dt = ReadXLSFile(msSpreadSheetFilePath, msSpreadsheetName)
                retryCount = retryCount + 1
                System.Threading.Thread.Sleep(100)
            End While
            If (dt Is Nothing = False) Then
                ' Single quotes are doubled so that a serial containing an apostrophe cannot break
                ' the DataTable filter expression.
                myRow = dt.Select("Serial_Number = '" & Replace(msSerNum, "'", "''") & "'")
                If (myRow.Length > 0) Then
                    For i = 0 To myRow.Length - 1
                        NewProdName = myRow(i).Item("Product_Name")
                        ' The first matching row whose product name starts with "M1326-" wins; its
                        ' full product number then drives the tier through the ProductNumber
                        ' setter.
                        If (Left(NewProdName, 6) = "M1326-") Then
                            ProductNumber = NewProdName
                            Return True
                        Else
                            msErrorDesc = "The specified serial number is not for a BioCommand product."
                        End If
                    Next i
                End If
                msErrorDesc = "No matching serial number was found in table " & msSpreadsheetName & "."
            Else
                msErrorDesc = "Table " & msSpreadsheetName & " could not be opened."
            End If
        Else
            msErrorDesc = "File " & msSpreadSheetFilePath & " could not be found."
        End If
        Return False
    End Function
    ''' <summary>
    ''' Checks the required fields, enforces the three-registration limit per serial and appends a
    ''' registration row. It returns True only when the database update reports "Success".
    ''' </summary>
    Private Function ValidateRegistration(ByVal ActKey As String) As Boolean
        Dim dt As DataTable = Nothing
        Dim sResult As String = Nothing
        Dim dc As clsDataConnection
        Dim row As DataRow
        Dim reg() As DataRow

        ' Required fields are checked in a fixed order, and only the first missing one is
        ' reported.
        If msFullUserName = "" Then
            msErrorDesc = "The UserName Property must be set."
            Return False
        ElseIf msOrganization = "" Then
            msErrorDesc = "The CompanyName Property must be set."
            Return False
        ElseIf msServerName = "" Then
            msErrorDesc = "The ServerName Property must be set."
            Return False
        ElseIf msDatabaseName = "" Then
            msErrorDesc = "The DatabaseName Property must be set."
            Return False
        ElseIf msDataTableName = "" Then
            msErrorDesc = "The DataTableName Property must be set."
            Return False
        End If

        dc = New clsDataConnection(msServerName)
        ' The table is loaded only outside TestMode. In TestMode dt stays Nothing, and the method
        ' ends with the "could not be opened" message.
        If TestMode = False Then
            dt = New DataTable(msDataTableName)
            sResult = dc.GetDb(dt, msDatabaseName, msDataTableName)
            ' clsDataConnection reports success with the literal string "Success"; any other text
            ' is passed through as the error description.
            If (sResult <> "Success") Then
                msErrorDesc = sResult
                Return False
            End If
        End If
        If (dt Is Nothing = False) Then
            reg = dt.Select("SerialNum = '" & Replace(msSerNum, "'", "''") & "'")
            'only allow three registrations
            If (reg.Length >= 3) Then
                ' Special access numbers are exempt from the three-registration limit.
                If (IsSpecialAccessNumber(msSerNum) = False) Then
                    msErrorDesc = "This serial number has already been registered three times."
                    Return False
                End If
            End If
            row = dt.NewRow()
            ' The timestamp is stored as a short date string in the current culture, so its format
            ' depends on the machine running the code.
            row.Item("TStamp") = System.DateTime.Now.ToShortDateString
            row.Item("PreName") = msPreName
            row.Item("FName") = msFirstName
            row.Item("LName") = msLastName
            row.Item("FullName") = msFullUserName
            row.Item("Title") = msTitle
            row.Item("Organization") = msOrganization
            row.Item("Address") = msAddress
            row.Item("Building") = msBldg
            row.Item("Dept") = msDept
            row.Item("City") = msCity
            row.Item("State") = msState
            row.Item("Zip") = msZip
            row.Item("Country") = msCountry
            row.Item("Phone") = msPhone
            row.Item("Fax") = msFax
            row.Item("Email") = msEMail
            row.Item("SerialNum") = msSerNum
            row.Item("LicenseNum") = ActKey
            ' The product type label follows the tier set during serial validation. Anything other
            ' than the three paid tiers is logged as "BioCommand Demo".
            If (msVersion = "Platinum") Then
                row.Item("ProductType") = "BioCommand CFR21"
            ElseIf (msVersion = "Gold") Then
                row.Item("ProductType") = "BioCommand Batch Control"
            ElseIf (msVersion = "Silver") Then
                row.Item("ProductType") = "BioCommand Track and Trend"
            Else
                row.Item("ProductType") = "BioCommand Demo"
            End If
            row.Item("IPAdder") = msIPAddr
            dt.Rows.Add(row)
            If (TestMode = False) Then
                sResult = dc.UpdateDb(dt, msDatabaseName, msDataTableName)
            End If
            ' In TestMode sResult is still Nothing here, which does not equal "Success", so this
            ' branch reports a failure.
            If (sResult <> "Success") Then
                msErrorDesc = "Unable to add new registration to table " & msDataTableName & "."
            Else
                Return True
            End If
        Else
            msErrorDesc = "Table " & msDataTableName & " could not be opened."
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True for a 9-digit serial that encodes its own date and check value, and only within
    ''' 7 days after that encoded date.
    ''' </summary>
    Private Function IsSpecialAccessNumber(ByVal SerNum As String) As Boolean
        Dim dtDTStr As String
        Dim intMonth As Integer
        Dim intDate As Integer
        Dim intCheck As Integer
        Dim dStartDate As Date
        Dim intDateDiff As Long
        Dim cultProv As System.Globalization.CultureInfo
        Dim intYear As Integer

        If Len(SerNum) <> 9 Then
            Return False
        ElseIf IsNumeric(SerNum) = False Then
            Return False
        End If

        ' Digits are read out of order: the year from digits 1-2, the month from digits 9 then 8,
        ' the day from digits 6 then 5, and the check from digits 3-4 followed by digit 7.
        intYear = CInt(Left(SerNum, 2))
        intMonth = CInt(Right(SerNum, 1)) * 10 + CInt(Mid(SerNum, 8, 1))
        intDate = CInt(Mid(SerNum, 6, 1)) * 10 + CInt(Mid(SerNum, 5, 1))
        intCheck = CInt(Mid(SerNum, 3, 2)) * 10 + CInt(Mid(SerNum, 7, 1))

        ' The check is year × day × month mod 1000. For example, year 70, day 15 and month 6 give
        ' 6300 mod 1000 = 300, so digits 3-4 must be "30" and digit 7 must be "0".
        If (((intYear Mod 100) * intDate * intMonth) Mod 1000 <> intCheck) Then
            Return False
        End If

        cultProv = New System.Globalization.CultureInfo("en-us")
        ' The two-digit year is offset by 1942, so 70 becomes 2012. The date is built as
        ' year/month/day and parsed with en-US rules so that the parse does not depend on the
        ' machine's culture.
        dtDTStr = Format(intYear + 1942, "00") & "/" & Format(intMonth, "00") & "/" & Format(intDate, "00")
        dStartDate = Convert.ToDateTime(dtDTStr, cultProv)
        intDateDiff = DateDiff(DateInterval.Day, dStartDate, Now)
        ' The serial is accepted on its encoded date and for 7 days after it. A date in the future
        ' gives a negative difference and is rejected.
        If (intDateDiff < 0 Or intDateDiff > 7) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Loads a worksheet or CSV file into a DataTable, choosing the reader by the file extension
    ''' regardless of case. Any other extension returns Nothing.
    ''' </summary>
    Private Function ReadXLSFile(ByVal sourceFile As String, ByVal worksheetName As String) As DataTable
        Dim dt As DataTable
        If UCase(Right(sourceFile, 4)) = ".XLS" Then
            Try
                Dim connection As System.Data.OleDb.OleDbConnection = Nothing
                Dim command As System.Data.OleDb.OleDbCommand = Nothing
                Dim adapter As System.Data.OleDb.OleDbDataAdapter = Nothing
                ' HDR=Yes takes column names from the first row. IMEX=1 reads mixed-type columns
                ' as text, so serial numbers can be compared as strings in the filter.
                Dim strConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sourceFile & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=1"""
                connection = New System.Data.OleDb.OleDbConnection(strConnectionString)
                connection.Open()
                ' Jet addresses a worksheet as its name followed by "$" in brackets, so the sheet
                ' name must match exactly.
                command = New System.Data.OleDb.OleDbCommand("SELECT * FROM [" & worksheetName & "$]", connection)
                command.CommandType = CommandType.Text
                adapter = New System.Data.OleDb.OleDbDataAdapter(command)
                dt = New DataTable
                adapter.Fill(dt)

                connection.Close()
                connection.Dispose()
                command.Dispose()
                adapter.Dispose()

                Return dt
            Catch ex As Exception
                ' Any failure, including a missing provider or sheet, collapses to Nothing, and
                ' ValidateSerialNumber reports that as an unopenable table.
                Return Nothing
            End Try
        ElseIf UCase(Right(sourceFile, 4)) = ".CSV" Then
            Dim lineCount As Integer = 0
            Dim inpLine As String
            Dim fldOut As String = ""
            Dim moreData As Boolean
            Dim colCount As Integer
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(sourceFile)
            Dim dr As DataRow
            Dim dc As DataColumn
            dt = New DataTable

            While sr.EndOfStream = False
                inpLine = sr.ReadLine()
                ' The first line supplies the column names; every column is typed as String.
                If lineCount = 0 Then
                    Do
                        moreData = GetCSVFld(inpLine, fldOut)
                        If moreData = True Then
                            dc = New DataColumn(fldOut)
                            dc.DataType = System.Type.GetType("System.String")
                            dt.Columns.Add(dc)
                        End If
                    Loop While moreData = True
                    ' This table name is fixed whatever the file name is.
                    dt.TableName = "bcextract"
                    dt.AcceptChanges()
                Else
                    dr = dt.NewRow
                    colCount = 0
                    Do
                        moreData = GetCSVFld(inpLine, fldOut)
                        If moreData = True Then
                            ' Fields fill columns by position, so a data line with more quoted
                            ' fields than the header has columns makes the assignment throw.
                            dr(colCount) = fldOut
                            colCount = colCount + 1
                        End If
                    Loop While moreData = True
                    dt.Rows.Add(dr)
                End If
                lineCount = lineCount + 1
            End While
            Return dt
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Inserts one registration row of serial, product number, user, company and key into the named
    ''' worksheet. It returns False on any OLE DB error.
    ''' </summary>
    Private Function AddRegistrationRow(ByVal sourceFile As String, ByVal worksheetName As String, ByVal ActKey As String) As Boolean
        Dim strConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sourceFile & ";Extended Properties=""Excel 8.0;HDR=Yes"""
        Dim connection As System.Data.OleDb.OleDbConnection = Nothing
        Dim command As System.Data.OleDb.OleDbCommand = Nothing

        Try
            connection = New System.Data.OleDb.OleDbConnection(strConnectionString)
            connection.Open()
            command = New System.Data.OleDb.OleDbCommand
            command.Connection = connection
            ' The OLE DB provider binds "?" placeholders by position, so the five parameters must
            ' be added in exactly this column order; their names are ignored.
            command.CommandText = "Insert into [" & worksheetName & "$] (SERIALNUMBER, PRODUCTNUMBER, USERNAME, COMPANYNAME, ACTIVATIONKEY) " & _
                "values (?, ?, ?, ?, ?)"
            ' If(x, "") passes an empty string instead of Nothing so that each parameter has a
            ' value to bind.
            command.Parameters.AddWithValue("@SerialNumber", If(msSerNum, ""))
            command.Parameters.AddWithValue("@ProductNumber", If(msProdNum, ""))
            command.Parameters.AddWithValue("@UserName", If(msFullUserName, ""))
            command.Parameters.AddWithValue("@CompanyName", If(msOrganization, ""))
            command.Parameters.AddWithValue("@ActivationKey", If(ActKey, ""))
            command.ExecuteNonQuery()
            connection.Close()
            connection.Dispose()
            command.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Pulls the next double-quoted field from Inp into Fld and consumes it, including one trailing
    ''' comma, from Inp. It returns False when no complete quoted field remains, which ends the
    ''' callers' loops.
    ''' </summary>
    Private Function GetCSVFld(ByRef Inp As String, ByRef Fld As String) As Boolean
        Dim idx As Integer

        idx = InStr(Inp, Chr(34))
        If idx > 0 Then
            ' Everything up to and including the opening quote is dropped, so any unquoted text
            ' before it is skipped. For example, "x,""a"",""b""" leaves "a"",""b""".
            Inp = Right(Inp, Len(Inp) - idx)
            idx = InStr(Inp, Chr(34))
            If idx > 0 Then
                ' The field ends at the next quote. An empty quoted field "" yields Fld = "" and
                ' still returns True.
                Fld = Left(Inp, idx - 1)
                Inp = Right(Inp, Len(Inp) - idx)
                ' Only a comma directly after the closing quote is removed. Any other separator
                ' text is skipped by the next call's search for a quote.
                If Left(Inp, 1) = Chr(44) Then
                    Inp = Right(Inp, Len(Inp) - 1)
                End If
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
