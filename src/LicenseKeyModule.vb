Imports System.Configuration

Module LicenseKeyModule

    ''' <summary>
    ''' Opened once when the module is first used, from the running executable's own config file.
    ''' SaveToConfig and ReadFromConfig both work on this one shared object, so a value saved
    ''' through it can be read back through it straight away.
    ''' </summary>
    Private Config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

    ''' <summary>
    ''' Holds the character-code sum that ChangeCompanyNametoNumber produces. ReadCompanyInfoFromKey
    ''' compares against it, so that sum has to be computed before the comparison runs.
    ''' </summary>
    Private iInputtedCompanyName As Integer
    ''' <summary>
    ''' Set by ReadLicenseTypeFromKey, ReadDateFromKey, ReadCompanyFilterFromKey and ErrorInKey, and
    ''' a later step overwrites an earlier one. For example, a dated key with filter flag "Y" first
    ''' gets DateExpirerLicenseKey and then ends as DateExpirerCompanyFilterLicenseKey.
    ''' </summary>
    Private LicenseKeyType As Integer

    Const ValidLicenseKey As Integer = 1
    Const DateExpirerLicenseKey As Integer = 2
    Const DateExpirerCompanyFilterLicenseKey As Integer = 3
    Const CustomReport As Integer = 3
    Const EvaluationMode As Integer = 4

    Private CompanyName As String
    Private CompanyFilter As String

    ''' <summary>
    ''' These error codes are passed to ErrorInKey, which uses them to choose the message shown to
    ''' the user.
    ''' </summary>
    Const CompanyNameInputError As Integer = 1
    Const ProductCodeError As Integer = 2
    Const IncorrectDate As Integer = 3
    Const InvalidKey As Integer = 4
    Const InvalidCompanyFilter As Integer = 5
    Const InvalidVersion As Integer = 6

    ''' <summary>
    ''' Expects text shaped like "Name: Ab\nLicenseKey: K". "LicenseKey" is found at 9, and the key
    ''' is the trimmed text after the first ":" that follows it, giving "K". The text before
    ''' position 8 is "Name: Ab", and the trimmed part after its first ":" is the company name "Ab".
    ''' </summary>
    Public Function ReadLicenseFile() As Boolean
        ' If "LicenseKey" is missing, or sits at position 0, the If block is skipped and the
        ' function returns this False without logging anything.
        ReadLicenseFile = False

        Try
            Dim FileContent As String
            FileContent = My.Computer.FileSystem.ReadAllText(gsLicenseFile)

            Dim iSpacePos As Integer

            Dim iPos As Integer = FileContent.IndexOf("LicenseKey")

            If iPos > 0 Then
                Dim sKeyPart As String = FileContent.Substring(iPos)
                iSpacePos = sKeyPart.IndexOf(":")
                gsLicenseKey = sKeyPart.Substring(iSpacePos + 1).Trim()
                ' Cutting at iPos - 1 also drops the single character just before the marker, such
                ' as the line break. The iPos > 0 test keeps this length from going negative.
                FileContent = FileContent.Substring(0, iPos - 1)

                iSpacePos = FileContent.IndexOf(":")
                FileContent = FileContent.Substring(iSpacePos + 1)
                gsCompanyName = FileContent.Trim()

                ' When parsing succeeds, the key and the company name have already been written to
                ' the config by ParseInfoFromLicenseKey before this log line runs.
                If ParseInfoFromLicenseKey() Then
                    AddLine("License Key read from .lic file is valid", 1)
                    Return True
                Else
                    AddLine("License Key File is incorrect", 3)
                    Return False
                End If
            End If
        Catch ex As Exception
            AddLine("License Key File is incorrect", 3)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Settings(name) yields Nothing for a key the file lacks, so .Value throws. That exception is
    ''' caught and logged, and nothing is added. sValue is only read here, even though it is passed
    ''' ByRef.
    ''' </summary>
    Public Sub SaveToConfig(ByVal sName As Object, ByRef sValue As Object)
        Try
            Config.AppSettings.Settings(CType(sName, String)).Value = CType(sValue, String)
            ' Full mode writes every setting back, not only the one that changed.
            Config.Save(ConfigurationSaveMode.Full)
            ' Refreshing the section makes later ConfigurationManager.AppSettings reads pick up
            ' the newly saved value instead of the cached one.
            ConfigurationManager.RefreshSection("appSettings")
        Catch ex As Exception
            AddLine("Error in SaveToConfig: " & ex.Message, 3)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the licence key and company name into the appSettings of another program's config
    ''' file (the client program's EWR5-Computer.exe.Config), as SaveToConfig does for this one.
    ''' Like SaveToConfig it only sets keys the file already has.
    ''' </summary>
    Public Sub EditConfigFile(ByVal sConfigFile As String)
        Try
            Dim oMap As New ExeConfigurationFileMap()
            oMap.ExeConfigFilename = sConfigFile
            ' The map points OpenMappedExeConfiguration at an arbitrary config path, not at this
            ' executable's own file.
            Dim oConfig As Configuration = ConfigurationManager.OpenMappedExeConfiguration(oMap, ConfigurationUserLevel.None)
            oConfig.AppSettings.Settings("LicenseKey").Value = gsLicenseKey
            oConfig.AppSettings.Settings("CompanyName").Value = gsCompanyName
            ' Modified mode writes back only the entries that changed.
            oConfig.Save(ConfigurationSaveMode.Modified)
            AddLine("License Key written to: " & sConfigFile, 1)
        Catch ex As Exception
            AddLine("Error in EditConfigFile: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value through ByRef sValue. There is no Try here, so a missing key throws to the
    ''' caller. It reads the shared Config object, which reflects any in-memory change made by
    ''' SaveToConfig.
    ''' </summary>
    Public Sub ReadFromConfig(ByVal sName As Object, ByRef sValue As Object)
        sValue = Config.AppSettings.Settings(CType(sName, String)).Value
    End Sub

    ''' <summary>
    ''' Does the same parsing as ReadLicenseFile but reads gsConfigFile, and writes the same log
    ''' messages.
    ''' </summary>
    Public Function ReadConfigFile() As Boolean
        ReadConfigFile = False

        Try
            Dim FileContent As String
            FileContent = My.Computer.FileSystem.ReadAllText(gsConfigFile)

            Dim iSpacePos As Integer

            Dim iPos As Integer = FileContent.IndexOf("LicenseKey")

            If iPos > 0 Then
                Dim sKeyPart As String = FileContent.Substring(iPos)
                iSpacePos = sKeyPart.IndexOf(":")
                gsLicenseKey = sKeyPart.Substring(iSpacePos + 1).Trim()
                FileContent = FileContent.Substring(0, iPos - 1)

                iSpacePos = FileContent.IndexOf(":")
                FileContent = FileContent.Substring(iSpacePos + 1)
                gsCompanyName = FileContent.Trim()

                If ParseInfoFromLicenseKey() Then
                    AddLine("License Key read from .lic file is valid", 1)
                    Return True
                Else
                    AddLine("License Key File is incorrect", 3)
                    Return False
                End If
            End If
        Catch ex As Exception
            AddLine("License Key File is incorrect", 3)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asks the user whether to re-enter the key. Yes returns True. Any other answer switches
    ''' LicenseKeyType to EvaluationMode and returns False. A code with no Case, such as
    ''' InvalidVersion, shows no box: iResult stays 0, which is not vbYes, so that path ends in
    ''' evaluation mode.
    ''' </summary>
    Private Function ErrorInKey(ByVal iMsg As Integer) As Boolean
        Dim iResult As MsgBoxResult
        Select Case iMsg
            Case CompanyNameInputError
                iResult = MsgBox("The License Key entered does not match your inputted Company Name. Would you like to re-enter?", MsgBoxStyle.YesNo)
            Case ProductCodeError
                iResult = MsgBox("The License Key you entered is invalid for EWR. Would you like to re-enter?", MsgBoxStyle.YesNo)
            Case IncorrectDate
                iResult = MsgBox("The License Key entered has an incorrect date. Would you like to re-enter?", MsgBoxStyle.YesNo)
            Case InvalidKey
                iResult = MsgBox("The License Key you entered is invalid. Would you like to re-enter?", MsgBoxStyle.YesNo)
            Case InvalidCompanyFilter
                iResult = MsgBox("The License Key you entered has an invalid company filter. Would you like to re-enter?", MsgBoxStyle.YesNo)
        End Select
        If iResult = vbYes Then
            Return True
        Else
            LicenseKeyType = EvaluationMode
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first one that fails. The company number
    ''' has to be computed first, because ReadCompanyInfoFromKey compares against it. ErrorInKey's
    ''' return value is not used here, so the user's answer only affects LicenseKeyType. The key
    ''' must be at least 29 characters long; otherwise a Substring call throws, and that exception
    ''' reaches the caller.
    ''' </summary>
    Public Function ParseInfoFromLicenseKey() As Boolean
        ChangeCompanyNametoNumber()

        If Not ReadCompanyInfoFromKey() Then
            ErrorInKey(CompanyNameInputError)
            Return False
        End If

        If Not ReadProductCodeFromKey() Then
            ErrorInKey(ProductCodeError)
            Return False
        End If

        Dim bDateCorrect As Boolean

        If Not ReadLicenseTypeFromKey(bDateCorrect) Then
            If bDateCorrect Then
                ErrorInKey(IncorrectDate)
                Return False
            Else
                ErrorInKey(InvalidKey)
                Return False
            End If
        End If

        VerifyChecksum()

        If Not ReadCompanyFilterFromKey() Then
            ErrorInKey(InvalidCompanyFilter)
            Return False
        End If

        If Not ReadVersionFromKey() Then
            ErrorInKey(InvalidVersion)
            Return False
        End If

        ' Assigning to the function name sets True as the result, and execution carries on to the
        ' saves below. Only a key that passes every check gets persisted.
        ParseInfoFromLicenseKey = True

        SaveToConfig("LicenseKey", gsLicenseKey)

        CompanyName = gsCompanyName
        SaveToConfig("CompanyName", gsCompanyName)

    End Function

    ''' <summary>
    ''' The version digit comes from index 25, and the product letter at index 14 decides what it
    ''' must match. "C" compares it with gsVersion's first character, so key digit "5" passes with
    ''' gsVersion "5.1". "W" needs "2", and any other letter needs "3". A non-digit leaves sVersion
    ''' empty, which never equals "2" or "3".
    ''' </summary>
    Private Function ReadVersionFromKey() As Boolean
        Dim sVersion As String = ""
        Dim sHolder As String = gsLicenseKey.Substring(25, 1)
        If IsNumeric(sHolder) Then
            sVersion = sHolder
        End If

        Select Case gsLicenseKey.Substring(14, 1)
            Case "C"
                If sVersion = gsVersion.Substring(0, 1) Then
                    Return True
                Else
                    AddLine("Version of License Key (" & sVersion & ") doesn't match that of program (" & gsVersion, 1)
                    Return False
                End If
            Case "W"
                If sVersion = "2" Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                If sVersion = "3" Then
                    Return True
                Else
                    Return False
                End If
        End Select
    End Function

    ''' <summary>
    ''' The flag at index 7 turns on the company filter only when it is "Y". Then the digit at index
    ''' 15 chooses the filter name and the license type. Any other flag returns True and leaves
    ''' CompanyFilter and LicenseKeyType as they were.
    ''' </summary>
    Private Function ReadCompanyFilterFromKey() As Boolean
        Dim sHolder As String = gsLicenseKey.Substring(7, 1)
        Dim iCompanyFilter As Integer

        If sHolder = "Y" Then
            sHolder = gsLicenseKey.Substring(15, 1)
            If IsNumeric(sHolder) Then
                iCompanyFilter = CType(sHolder, Integer)
                If iCompanyFilter < 10 Then
                    CompanyFilter = GetCompanyFilterName(sHolder)
                    LicenseKeyType = DateExpirerCompanyFilterLicenseKey
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Maps a single digit "0"-"9" to a fixed name. Any other string gives "".
    ''' </summary>
    Private Function GetCompanyFilterName(ByVal sHolder As String) As String

        Select Case sHolder
            Case "0"
                Return "Acer"
            Case "1"
                Return "Dell"
            Case "2"
                Return "Gateway"
            Case "3"
                Return "HP"
            Case "4"
                Return "IBM"
            Case "5"
                Return "Lenavo"
            Case "6"
                Return "Mind"
            Case "7"
                Return "Northern Micro"
            Case "8"
                Return "Seanix Technology"
            Case "9"
                Return "Toshiba"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' The letter at index 21 picks the license kind. "F" means full, "D" means dated and is
    ''' checked by ReadDateFromKey, and "C" builds giLKCheckSum from the digits at indexes 22, 18
    ''' and 8. For example, "4", "0" and "7" give "407", which becomes 407. The "C" path does not
    ''' change LicenseKeyType.
    ''' </summary>
    Private Function ReadLicenseTypeFromKey(Optional ByVal bDate As Boolean = True) As Boolean
        Dim sHolder As String = gsLicenseKey.Substring(21, 1)
        AddLine("This is License Key Type: " & sHolder, 1)

        Select Case sHolder
            Case "F"
                LicenseKeyType = ValidLicenseKey
                Return True
            Case "D"
                If ReadDateFromKey() Then
                    Return True
                Else
                    Return False
                End If
            Case "C"
                ReadLicenseTypeFromKey = True
                If IsNumeric(gsLicenseKey.Substring(22, 1)) Then
                    sHolder = gsLicenseKey.Substring(22, 1)
                End If
                If IsNumeric(gsLicenseKey.Substring(18, 1)) Then
                    sHolder += gsLicenseKey.Substring(18, 1)
                End If
                If IsNumeric(gsLicenseKey.Substring(8, 1)) Then
                    sHolder += gsLicenseKey.Substring(8, 1)
                End If
                If Not sHolder = "C" Then
                    giLKCheckSum = CType(sHolder, Integer)
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Builds the text "MM/dd/yyyy" from scattered positions. The month letter comes from index 28,
    ''' the day digits from 20 and 1, and the year from "20" plus the digits at 12 and 10. For
    ''' example, 'C', '1', '5', '2', '7' give "03/15/2027".
    ''' </summary>
    Private Function ReadDateFromKey() As Boolean
        Dim sMonth As String = ""
        Dim sHolder As String

        sHolder = gsLicenseKey.Substring(28, 1)
        ' A letter outside A-L leaves sMonth empty, so the date text starts with "/".
        ConvertLettertoNumber(sHolder, sMonth)
        sMonth &= "/"
        AddLine("This is Month: " & sMonth, 1)

        sHolder = gsLicenseKey.Substring(20, 1)
        sMonth &= sHolder
        AddLine("This is day 1: " & sHolder, 1)
        sHolder = gsLicenseKey.Substring(1, 1)
        AddLine("This is day 2: " & sHolder, 1)
        sMonth &= sHolder
        sMonth &= "/"

        sHolder = gsLicenseKey.Substring(12, 1)
        AddLine("This is year 1: " & sHolder, 1)
        sMonth &= "20"
        sMonth &= sHolder
        sHolder = gsLicenseKey.Substring(10, 1)
        AddLine("This is year 2: " & sHolder, 1)
        sMonth &= sHolder

        AddLine("This is date: " & sMonth, 1)
        CheckDateFormatvsComputer(sMonth)
        AddLine("After computer date format check the date is: " & sMonth, 1)

        ' Both IsDate and the conversion depend on the current culture's date format. The date
        ' must be strictly later than Now.
        If IsDate(sMonth) Then
            Dim dDate As Date = CType(sMonth, Date)
            If dDate > Now() Then
                LicenseKeyType = DateExpirerLicenseKey
                ' The stored expiry text has no zero padding, so 15 March 2027 is kept as
                ' "2027-3-15".
                gsExpiryDate = dDate.Year.ToString & "-" & dDate.Month.ToString & "-" & dDate.Day.ToString
                gdExpiryDate = dDate
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Matches only uppercase "A" to "L", giving "01" to "12". Any other letter leaves sNumber
    ''' unchanged.
    ''' </summary>
    Private Sub ConvertLettertoNumber(ByVal sLetter As String, ByRef sNumber As String)
        Select Case sLetter
            Case "A"
                sNumber = "01"
            Case "B"
                sNumber = "02"
            Case "C"
                sNumber = "03"
            Case "D"
                sNumber = "04"
            Case "E"
                sNumber = "05"
            Case "F"
                sNumber = "06"
            Case "G"
                sNumber = "07"
            Case "H"
                sNumber = "08"
            Case "I"
                sNumber = "09"
            Case "J"
                sNumber = "10"
            Case "K"
                sNumber = "11"
            Case "L"
                sNumber = "12"
        End Select
    End Sub

    ''' <summary>
    ''' The product letter at index 14 must be "S", "C" or "W". ReadVersionFromKey relies on the
    ''' same position.
    ''' </summary>
    Private Function ReadProductCodeFromKey() As Boolean
        Dim sHolder As String = gsLicenseKey.Substring(14, 1)
        Select Case sHolder
            Case "S"
                Return True
            Case "C"
                Return True
            Case "W"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Joins the digits found at indexes 27, 26, 4 and 3, in that order, skipping any non-digits,
    ''' and compares the result numerically with the name sum. For the name "Ab" (65+98=163), the
    ''' digits '0', '1', '6', '3' give "0163", which equals 163. If none of the four is a digit, the
    ''' string is empty and the check fails.
    ''' </summary>
    Private Function ReadCompanyInfoFromKey() As Boolean
        Dim sNumber As String = ""
        Dim sHolder As String

        sHolder = gsLicenseKey.Substring(27, 1)
        If IsNumeric(sHolder) Then
            sNumber = sHolder
        End If

        sHolder = gsLicenseKey.Substring(26, 1)
        If IsNumeric(sHolder) Then
            sNumber &= sHolder
        End If

        sHolder = gsLicenseKey.Substring(4, 1)
        If IsNumeric(sHolder) Then
            sNumber &= sHolder
        End If

        sHolder = gsLicenseKey.Substring(3, 1)
        If IsNumeric(sHolder) Then
            sNumber &= sHolder
        End If

        If IsNumeric(sNumber) Then
            If CType(sNumber, Integer) = iInputtedCompanyName Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds up Asc of every character, using GetChar's 1-based index. Case and spaces change the
    ''' total, and an empty name gives 0.
    ''' </summary>
    Private Sub ChangeCompanyNametoNumber()
        Dim sTemp As String = gsCompanyName
        Dim iTempLen As Integer = sTemp.Length
        Dim iTempAsc As Integer
        Dim iTempAdd As Integer

        For i As Integer = 1 To iTempLen
            iTempAsc = Asc(GetChar(sTemp, i))
            iTempAdd += iTempAsc
        Next

        iInputtedCompanyName = iTempAdd
    End Sub

End Module
