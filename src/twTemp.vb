Imports Excel = Microsoft.Office.Interop.Excel

Module twTemp


    'TW License Parameters
    Private Const TW_LICENSE_MSG As String = "Your SPLITTEXT formula is not licensed."
    Private Const TW_LICENSE_SETTING_TRIAL As String = "c6j3pdx18mfse97i"
    Private Const TW_LICENSE_APPNAME As String = "XLS1 ST System Array"
    Private Const TW_LICENSE_SECTION As String = "Elements"
    Private Const TW_LICENSE_KEY_FIRSTUSAGE As String = "Default Element"
    Private Const TW_LICENSE_TRIALLENGTH As Integer = 3 'Number of days in trial
    Private Const TW_LICENSE_TRIALARGITEMMAX As Integer = 5
    Private Const TW_LICENSE_TRIALFORMULAMAX As Integer = 0
    Private Const TW_LICENSE_NUMOFATTEMPTS As Integer = 3
    Private Const TW_LICENSE_WAITSECONDS As Integer = 6
    Private Const TW_LICENSE_MAXCHAR As Integer = 36
    Private Const TW_LICENSE_DECRYPTED_ITEM As Integer = 0
    Private Const TW_LICENSE_ENCRYPTED_ITEM As Integer = 1
    Private Const TW_LICENSE_DELIMITER As String = "-"
    Private Const TW_LICENSE_GROUPS_PER_LICENSE As Integer = 4
    Private Const TW_LICENSE_DATE_OFFSET As Integer = 31
    Public Const TW_LICENSE_TFLDR As String = "twswST1"
    Private Const TW_ERROR_INVALID_DATE As Integer = 6000
    Private Const TW_ERROR_INVALID_TFILE As Integer = 6001

    Private ReadOnly Property XL As Excel.Application
        Get
            'The add-in's Excel application
            XL = ExcelDna.Integration.ExcelDnaUtil.Application
        End Get
    End Property

    Private ReadOnly Property RandRemindValue As Integer
        Get
            'A fresh random whole number from 0 to 2: the reminder shows when it is 0
            Randomize()
            RandRemindValue = Int(Rnd() * 3)
        End Get
    End Property

    Private Function TW_LICENSE_KEY_NUMBER()

        TW_LICENSE_KEY_NUMBER = New String() { _
            "Element Mask", _
            "MRU (0)", _
            "MRU (1)", _
            "MRU (2)", _
            "MRU (3)", _
            "MRU (4)", _
            "MRU (5)", _
            "MRU (6)", _
            "MRU (7)", _
            "MRU (8)", _
            "MRU (9)", _
            "MRU (10)", _
            "MRU (11)", _
            "MRU (12)", _
            "MRU (13)", _
            "MRU (14)" _
            }

    End Function

    Private Function arrGetSettingLicenseKeyNumber() As String()

        'Read saved settings for trial period in order to calculate time left
        Dim k As Long
        Dim x(0 To UBound(TW_LICENSE_KEY_NUMBER())) As String
        For k = 0 To UBound(TW_LICENSE_KEY_NUMBER())
            x(k) = GetSetting(TW_LICENSE_APPNAME, TW_LICENSE_SECTION, TW_LICENSE_KEY_NUMBER()(k), "")
        Next k

        arrGetSettingLicenseKeyNumber = x

    End Function

    Private Function bIsGivenLicenseSettingValid(sGivenLicenseSetting As String) As Boolean

        'Returns true if the setting appears to be a valid license
        'number, otherwise returns false. A setting will only be deemed to be a valid license if all groups
        'contain at least the required number of characters. The checks do not ensure the validity of the license

        Dim i As Long
        Dim k As Long
        Dim c As String
        Dim bCacheTrueValueAtK As Boolean
        Dim lNumOfCharFound As Long

        bIsGivenLicenseSettingValid = False
        If Len(sGivenLicenseSetting) <= 0 Then Exit Function

        'Strip all characters except a-z, A-Z and 0-9
        sGivenLicenseSetting = Replace(Replace(LCase(Trim(sGivenLicenseSetting)), " ", ""), "-", "")

        bCacheTrueValueAtK = False
        lNumOfCharFound = 0
        For i = 0 To UBound(TW_LICENSE_SETTING_PAID())
            c = Mid(sGivenLicenseSetting, i + 1, 1)
            For k = 0 To UBound(TW_LICENSE_SETTING_PAID()(i))
                If TW_LICENSE_SETTING_PAID()(i)(k) = c Then bCacheTrueValueAtK = True
            Next k
            If bCacheTrueValueAtK Then lNumOfCharFound = lNumOfCharFound + 1
            bCacheTrueValueAtK = False
        Next i

        If lNumOfCharFound = UBound(TW_LICENSE_SETTING_PAID()) + 1 Then bIsGivenLicenseSettingValid = True

    End Function

    Private Function bHasAlreadyPaidLicense() As Boolean

        'Returns true if the setting appears to be a valid license, otherwise returns false.
        Dim sGivenLicenseSetting As String
        bHasAlreadyPaidLicense = False

        sGivenLicenseSetting = sDecryptedLicense(arrGetSettingLicenseKeyNumber())
        If bIsGivenLicenseSettingValid(sGivenLicenseSetting) Then bHasAlreadyPaidLicense = True

    End Function

    Private Function sFormattedLicense(d As String) As String

        'Returns a string of TW_LICENSE_GROUPS_PER_LICENSE groups of
        'characters by deleting existing groups (if any), lowering all characters, and stripping
        'trailing and leading spaces

        Dim k As Long
        Dim numOfGroupsToUse As Long
        numOfGroupsToUse = ((Len(TW_LICENSE_SETTING_TRIAL) / TW_LICENSE_GROUPS_PER_LICENSE) - 1)
        Dim c As String
        Dim x(0 To Len(TW_LICENSE_SETTING_TRIAL) + numOfGroupsToUse - 1) As String

        'Strip non alpha-numeric characters and lower case all chars
        d = Replace(Replace(LCase(Trim(d)), TW_LICENSE_DELIMITER, ""), " ", "")

        sFormattedLicense = ""

        If d <> "" Then

            'Iterate over every character
            For k = 0 To Len(TW_LICENSE_SETTING_TRIAL) - 1
                'isolate group number
                c = Mid(d, k + 1, 1)
                'add separator
                If k Mod TW_LICENSE_GROUPS_PER_LICENSE = 0 And k > 0 Then sFormattedLicense = sFormattedLicense & TW_LICENSE_DELIMITER
                'add actual character
                sFormattedLicense = sFormattedLicense & c
            Next k

        End If

    End Function

    Private Function sDecryptedLicense(ByRef arrE() As String) As String

        'Returns a string of TW_LICENSE_GROUPS_PER_LICENSE groups of
        'alpha-numeric characters closely resembling the original encrypted characters

        Dim k As Long
        sDecryptedLicense = ""

        For k = 0 To UBound(arrE)
            sDecryptedLicense = sDecryptedLicense & sFindDecryptedItem(arrE(k))
        Next k

        'format decrypted string
        sDecryptedLicense = sFormattedLicense(sDecryptedLicense)

    End Function

    Private Function sFindDecryptedItem(e As String) As String

        Dim i_element
        sFindDecryptedItem = ""

        For Each i_element In arrLicenseValueMap()
            If i_element(TW_LICENSE_ENCRYPTED_ITEM) = e Then
                sFindDecryptedItem = i_element(TW_LICENSE_DECRYPTED_ITEM)
                Exit For
            End If
        Next i_element

    End Function

    Private Function arrLicenseValueMap()

        ' Map hidden characters to actual ones
        arrLicenseValueMap = New Object() { _
            New String() {"a", "-6"}, _
            New String() {"b", "-9"}, _
            New String() {"c", "-5"}, _
            New String() {"d", "0"}, _
            New String() {"e", "-3"}, _
            New String() {"f", "-13"}, _
            New String() {"g", "13"}, _
            New String() {"h", "-4"}, _
            New String() {"i", "-17"}, _
            New String() {"j", "7"}, _
            New String() {"k", "-16"}, _
            New String() {"l", "5"}, _
            New String() {"m", "16"}, _
            New String() {"n", "14"}, _
            New String() {"o", "8"}, _
            New String() {"p", "17"}, _
            New String() {"q", "-1"}, _
            New String() {"r", "-11"}, _
            New String() {"s", "11"}, _
            New String() {"t", "-12"}, _
            New String() {"u", "18"}, _
            New String() {"v", "10"}, _
            New String() {"w", "6"}, _
            New String() {"x", "-7"}, _
            New String() {"y", "12"}, _
            New String() {"z", "4"}, _
            New String() {"0", "2"}, _
            New String() {"1", "-2"}, _
            New String() {"2", "-15"}, _
            New String() {"3", "-10"}, _
            New String() {"4", "1"}, _
            New String() {"5", "9"}, _
            New String() {"6", "15"}, _
            New String() {"7", "3"}, _
            New String() {"8", "-14"}, _
            New String() {"9", "-8"} _
            }

    End Function

    Private Function TW_LICENSE_SETTING_PAID()

        'Hide some characters
        Dim arrPaid(0 To Len(TW_LICENSE_SETTING_TRIAL) - 1) As Object
        arrPaid(0) = New String() {"8", "9", "l"}
        arrPaid(1) = New String() {"m", "e", "2"}
        arrPaid(2) = New String() {"0", "8", "6"}
        arrPaid(3) = New String() {"a", "4", "b"}
        arrPaid(4) = New String() {"w", "i", "t"}
        arrPaid(5) = New String() {"4", "2", "3"}
        arrPaid(6) = New String() {"7", "0", "d"}
        arrPaid(7) = New String() {"y", "3", "0"}
        arrPaid(8) = New String() {"b", "8", "0"}
        arrPaid(9) = New String() {"y", "9", "4"}
        arrPaid(10) = New String() {"7", "k", "g"}
        arrPaid(11) = New String() {"h", "m", "2"}
        arrPaid(12) = New String() {"9", "h", "n"}
        arrPaid(13) = New String() {"u", "i", "h"}
        arrPaid(14) = New String() {"1", "y", "5"}
        arrPaid(15) = New String() {"s", "0", "6"}
        TW_LICENSE_SETTING_PAID = arrPaid

    End Function

    Private Function sBackupFolderTemp(sEnvVar As String)

        'Outputs backup environment variables,
        'e.g. TEMP instead of TMP, and TMP instead of TEMP
        Dim sVal As String
        Dim sVar As String
        sVar = ""

        Dim k As Integer
        k = 1

        On Error GoTo FAILED

        Do
            sVal = Environ(k)
            If UCase(Trim(sVal)) Like UCase(Trim(sEnvVar & "=*")) Then
                sVar = Replace(sVal, sEnvVar & "=", "", 1, -1, vbTextCompare)
                Exit Do
            End If
            k = k + 1
        Loop Until sVal = ""

FAILED:

        sBackupFolderTemp = sVar

    End Function

    Private Function bBackupTemp() As Boolean

        'Tries to create a "twswST1" folder in the temp
        'directory defined by the Temp environment variable (or if that cannot be located, the TMP one)

        On Error GoTo FAILED1

        bBackupTemp = False

        Dim bhasDisplayAlerts As Boolean
        bhasDisplayAlerts = XL.DisplayAlerts

        XL.DisplayAlerts = False

        Dim sBakTemp As String
        sBakTemp = sBackupFolderTemp("TEMP")

        If sBakTemp = "" Then sBakTemp = sBackupFolderTemp("TMP")

        If sBakTemp <> "" Then

            'remove trailing blanks
            sBakTemp = Trim(sBakTemp)

            'remove trailing backslash (if it exists)
            sBakTemp = IIf(Right(sBakTemp, 1) = "\", Left(sBakTemp, Len(sBakTemp) - 1), sBakTemp)

            MkDir(sBakTemp & "\" & TW_LICENSE_TFLDR)

            bBackupTemp = bDoesTempExist(False)

            If Not bBackupTemp Then

                'if 'TEMP folder failed, try TMP

                sBakTemp = sBackupFolderTemp("TMP")

                If sBakTemp <> "" Then

                    'remove trailing blanks
                    sBakTemp = Trim(sBakTemp)

                    'remove trailing backslash (if it exists)
                    sBakTemp = IIf(Right(sBakTemp, 1) = "\", Left(sBakTemp, Len(sBakTemp) - 1), sBakTemp)

                    MkDir(sBakTemp & "\" & TW_LICENSE_TFLDR)

                    bBackupTemp = bDoesTempExist(False)

                End If

            End If

        End If

        XL.DisplayAlerts = bhasDisplayAlerts

Exit Function

FAILED1:
        XL.DisplayAlerts = bhasDisplayAlerts
        bBackupTemp = False

    End Function

    Private Function sFindEncryptedItem(D As String) As String

        Dim i_element
        sFindEncryptedItem = ""

        For Each i_element In arrLicenseValueMap()
            If i_element(TW_LICENSE_DECRYPTED_ITEM) = D Then
                sFindEncryptedItem = i_element(TW_LICENSE_ENCRYPTED_ITEM)
                Exit For
            End If
        Next i_element

    End Function

    Private Function arrEncryptedLicense(s As String) As String()

        'Outputs hidden characters given a string to be encrypted

        'Strip other characters
        s = Replace(Replace(LCase(Trim(s)), "-", ""), " ", "")

        Dim k As Long
        Dim c As String
        Dim x(0 To Len(s) - 1) As String
        Dim arrMap() As Object
        arrMap = arrLicenseValueMap()

        'Iterate over every character
        For k = 1 To Len(s)
            c = Mid(s, k, 1)

            x(k - 1) = sFindEncryptedItem(c)

        Next k

        arrEncryptedLicense = x

    End Function

    Private Sub SaveSettingLicenseKeyNumber(D As String)

        Dim k As Long
        Dim x(0 To UBound(TW_LICENSE_KEY_NUMBER())) As String

        'Save input information as encrypted characters
        x = arrEncryptedLicense(D)
        For k = 0 To UBound(x)
            SaveSetting(TW_LICENSE_APPNAME, TW_LICENSE_SECTION, TW_LICENSE_KEY_NUMBER()(k), x(k))
        Next k

    End Sub

    Private Function sFormatDate() As String

        'Outputs a date value as a string in format: ddmmyyyy
        Dim dYear As String, dMonth As String, dDay As String

        'Obtain now's date info
        dYear = Year(Now)
        dMonth = Right("0" & Trim(Month(Now)), 2)
        dDay = Right("0" & Trim(Day(Now)), 2)

        'Add 31 days to each component except month,
        'e.g. year 2005, month 12 (Dec) and day 01 will become ddmmyyyy = "32122036"
        dDay = Right("0" & Trim(CLng(dDay) + TW_LICENSE_DATE_OFFSET), 2)
        dYear = CLng(dYear) + TW_LICENSE_DATE_OFFSET

        'concatenate values
        sFormatDate = Replace(dDay & dMonth & dYear, " ", "")

        'Ensure value is a date
        If IsNumeric(sFormatDate) And Len(sFormatDate) = 8 Then
            Exit Function
        Else
            ' wrong time format
            Err.Raise(TW_ERROR_INVALID_DATE)
            sFormatDate = "xxxxxxxx"
        End If

    End Function

    Private Function dUnformatDate(sFormattedDate As String) As Date

        'Input a string of format ddmmyyyy to obtain dUnformatDate
        Dim dYear As String, dMonth As String, dDay As String

        If Trim(sFormattedDate) = "" Then
            dUnformatDate = DateAdd("d", -6, Now)
            Exit Function
        End If

        dDay = Right("00" & Trim(CLng(Left(sFormattedDate, 2)) - TW_LICENSE_DATE_OFFSET), 2)
        dMonth = Mid(sFormattedDate, 3, 2)
        dYear = Right("0000" & Trim(CLng(Right(sFormattedDate, 4)) - TW_LICENSE_DATE_OFFSET), 4)
        sFormattedDate = dYear & dMonth & dDay

        ' Ensure value is a date
        If IsNumeric(sFormattedDate) And Len(sFormattedDate) = 8 Then
            dUnformatDate = DateSerial(Left(sFormattedDate, 4), Mid(sFormattedDate, 5, 2), Right(sFormattedDate, 2))
            Exit Function
        Else
            'wrong time format, reset time
            Err.Raise(TW_ERROR_INVALID_DATE)
            dUnformatDate = DateAdd("d", -6, Now)
        End If

    End Function

    Private Function bIsInTrialMode(Optional bSuppressMsgs As Boolean = False) As Boolean

        'Checks the trial period and registry entries to determine if the trial is still activated.
        'If trial period has expired then the function returns false

        'Possible values returned:
        '   True - trial period still activated
        '   False - trial period expired

        On Error GoTo FAILED

        Dim sEnteredLicense As String
        Dim sFirstNum As String
        Dim dblDaysDiff As Long
        bIsInTrialMode = False
        ' Default time - should already exist after a key generation unless registry is modified
        dblDaysDiff = 29999

        'Read saved settings for trial period in order to calculate time left
        sEnteredLicense = sDecryptedLicense(arrGetSettingLicenseKeyNumber())
        sFirstNum = GetSetting(TW_LICENSE_APPNAME, TW_LICENSE_SECTION, TW_LICENSE_KEY_FIRSTUSAGE, "")

        'Suspect having a deleted trial key
        If (Replace(sEnteredLicense, TW_LICENSE_DELIMITER, "")) = "" And sFirstNum = "" Then
            'Try to resave trial key
            If Not bDoesTempExist() Then
                'Create the temp folder and save the trial key data
                If bBackupTemp() Then
                    SaveSettingLicenseKeyNumber(TW_LICENSE_SETTING_TRIAL)
                    ' Save trial first usage date
                    sFirstNum = sFormatDate()
                    SaveSetting(TW_LICENSE_APPNAME, TW_LICENSE_SECTION, TW_LICENSE_KEY_FIRSTUSAGE, sFirstNum)
                Else
                    If Not bSuppressMsgs Then MsgBox("Error while evaluating license status (" & TW_ERROR_INVALID_TFILE & ")." & vbCrLf & "Please contact Example Software at http://software-vendor.example")
                    bIsInTrialMode = False
                    Exit Function
                End If
            End If
        End If

        'Read saved settings for trial period in order to calculate time left
        sEnteredLicense = sDecryptedLicense(arrGetSettingLicenseKeyNumber())
        sFirstNum = GetSetting(TW_LICENSE_APPNAME, TW_LICENSE_SECTION, TW_LICENSE_KEY_FIRSTUSAGE, "")

        dblDaysDiff = DateDiff("d", dUnformatDate(sFirstNum).Date, Now.Date)

        If sEnteredLicense = sFormattedLicense(TW_LICENSE_SETTING_TRIAL) And _
           dblDaysDiff >= 0 And dblDaysDiff <= TW_LICENSE_TRIALLENGTH _
           And bDoesTempExist() Then bIsInTrialMode = True

        Exit Function

FAILED:
        bIsInTrialMode = False
    End Function

    Private Function bDoesTempExist(Optional bSuppressMsgs As Boolean = False) As Boolean

        ' Checks existence of a singly defined temporary subfolder (in a specific order), but does not attempt to create it if it does not exist.

        bDoesTempExist = False

        On Error GoTo FAILED1

        Dim sTemp As String
        sTemp = sBackupFolderTemp("TEMP")

        If sTemp = "" Then sTemp = sBackupFolderTemp("TMP")

        If Trim(sTemp) = "" Then Exit Function

        sTemp = sBackupFolderTemp("TEMP")

        If Trim(sTemp) <> "" Then

            'remove trailing blanks
            sTemp = Trim(sTemp)

            'remove trailing backslash (if it exists)
            sTemp = IIf(Right(sTemp, 1) = "\", Left(sTemp, Len(sTemp) - 1), sTemp)

            bDoesTempExist = (Dir(sTemp & "\" & TW_LICENSE_TFLDR, vbDirectory) <> "")

        End If

        If Not bDoesTempExist Then

            'if 'TEMP folder failed, try TMP

            sTemp = sBackupFolderTemp("TMP")

            If Trim(sTemp) <> "" Then

                'remove trailing blanks
                sTemp = Trim(sTemp)

                'remove trailing backslash (if it exists)
                sTemp = IIf(Right(sTemp, 1) = "\", Left(sTemp, Len(sTemp) - 1), sTemp)

                bDoesTempExist = (Dir(sTemp & "\" & TW_LICENSE_TFLDR, vbDirectory) <> "")

            End If

        End If

        Exit Function

FAILED1:
        bDoesTempExist = False

    End Function

    Private Sub waitXseconds(Optional dblSeconds As Double = TW_LICENSE_WAITSECONDS)

        'Forces a temporary pause for x number of seconds

        On Error GoTo FAILED2

        Dim i_time As Date
        i_time = DateAdd("s", dblSeconds, Now)
        If i_time > Now Then
            XL.Cursor = Excel.XlMousePointer.xlWait
            System.Windows.Forms.Application.DoEvents()
            XL.Wait(i_time)
        End If
        XL.Cursor = Excel.XlMousePointer.xlDefault
        On Error GoTo 0

        Exit Sub

FAILED2:
        XL.Cursor = Excel.XlMousePointer.xlDefault
        On Error GoTo 0

    End Sub

    Private Sub savePaidLicense(sPaidLicense As String)
        SaveSettingLicenseKeyNumber(sPaidLicense)
    End Sub

    Private Sub informOfValidKey()
        MsgBox("License key successfully registered.", vbOKOnly, "Split Text XL")
    End Sub

    Private Function bHasValidLicense() As Boolean

        'Returns true if the user:
        ' i) entered a license current number earlier and saved it in the registry
        ' or ii) has a correct trial key saved in the registry and has not exceeded the trial period
        ' or iii) enters a valid license at InputBox
        ' Function returns false otherwise.

        Dim strActivationKey As String, k As Long
        Dim strInputBoxPrompt As String
        bHasValidLicense = False 'Default setting returned by bHasValidLicense - license key not valid

        Dim strInitialPrompt As String
        strInitialPrompt = "Your 'Split Text XL' is not licensed."
        strInputBoxPrompt = strInitialPrompt
        strActivationKey = ""
        k = 0

        'Test for pre-existing license
        If bHasAlreadyPaidLicense() Then
            bHasValidLicense = True
        Else
            'Test for valid trial period
            If bIsInTrialMode() Then
                bHasValidLicense = True
            Else
                'Open InputBox to query user for key
                'repeat until user enters a valid key or selects cancel or is a third timer
                Do
                    k = k + 1
                    strActivationKey = InputBox(strInputBoxPrompt & vbCrLf & vbCrLf _
                                                & "- To purchase, please go to:" & vbCrLf _
                                                & "  http://software-vendor.example" & vbCrLf & vbCrLf _
                                                & "- If you already purchased a license key," & vbCrLf _
                                                & "  type your license key below:" & vbCrLf _
                                                & "  (e.g. XXXX-XXXX-XXXX-XXXX)", "SPLITTEXT")
                    strActivationKey = sFormattedLicense(strActivationKey)
                    If bIsGivenLicenseSettingValid(strActivationKey) Then
                        bHasValidLicense = True
                        savePaidLicense(strActivationKey)
                        strInputBoxPrompt = ""
                        informOfValidKey()
                    Else
                        strInputBoxPrompt = "You typed an invalid license key."
                    End If
                Loop Until bHasValidLicense Or strActivationKey = "" Or k > TW_LICENSE_NUMOFATTEMPTS
            End If
        End If

        ' If no valid license found, wait a few seconds, then report status as invalid license.
        If Not bHasValidLicense Then
            waitXseconds()
            MsgBox(TW_LICENSE_MSG, vbCritical, "SPLITTEXT")
        End If

    End Function

    Private Function bHasValidLicenseReminder_Office(bIsWord As Boolean, bIsAccess As Boolean) As Boolean

        'Returns true if the user:
        ' i) entered a license current number earlier and saved it in the registry
        ' or ii) is not in a trial period
        ' or iii) enters a valid license at InputBox
        ' Function returns false otherwise.

        Dim strInputBoxPrompt As String
        bHasValidLicenseReminder_Office = False 'Default setting returned by bHasValidLicenseReminder_Office - license key not valid

        Dim strInitialPrompt As String
        strInitialPrompt = "'Split Text XL' completed successfully!"
        strInputBoxPrompt = strInitialPrompt
        Dim strActivationKey As String
        strActivationKey = vbNullString
        Dim k As Long
        k = 0

        Dim bNeedsToBeChecked As Boolean
        bNeedsToBeChecked = False


        bNeedsToBeChecked = bIsInTrialMode(False) And Not bHasAlreadyPaidLicense()

        If bNeedsToBeChecked Then
            If (RandRemindValue <= 0) And ExcelDna.Integration.ExcelDnaUtil.Application.Ready Then
                Do
                    'Open InputBox to query user for key
                    'repeat until user enters a valid key or selects cancel or is a third timer
                    k = k + 1
                    If k > 1 Then waitXseconds(3)
                    strActivationKey = InputBox(strInputBoxPrompt & vbCrLf & vbCrLf _
                                                & "- To purchase, please go to:" & vbCrLf _
                                                & "  http://software-vendor.example" & vbCrLf & vbCrLf _
                                                & "- If you already purchased a license key," & vbCrLf _
                                                & "  type your license key below:" & vbCrLf _
                                                & "  (e.g. XXXX-XXXX-XXXX-XXXX)", "REMINDER")
                    strInputBoxPrompt = ""
                    strActivationKey = sFormattedLicense(strActivationKey)
                    If bIsGivenLicenseSettingValid(strActivationKey) Then
                        bHasValidLicenseReminder_Office = True
                        savePaidLicense(strActivationKey)
                        informOfValidKey()
                    Else
                        strInputBoxPrompt = "You typed an invalid license key."
                    End If
                Loop Until bHasValidLicenseReminder_Office Or strActivationKey = "" Or k > TW_LICENSE_NUMOFATTEMPTS
            End If
        Else
            bHasValidLicenseReminder_Office = True
        End If

        ' If an invalid license key was entered, report status as invalid license.
        If Not bHasValidLicenseReminder_Office And Trim(strActivationKey) <> "" Then
            MsgBox(strInputBoxPrompt _
                    & vbCrLf & vbCrLf & "- SPLITTEXT  can be purchased on the web:" & vbCrLf _
                    & "  http://software-vendor.example" & vbCrLf & vbCrLf _
                    & "- If you already purchased a license key, go to:" & vbCrLf _
                    & "  http://software-vendor.example/contact" & vbCrLf _
                    & "  or e-mail: support@software-vendor.example", vbCritical, "SPLITTEXT")
        End If

    End Function

    Public Function bHasValidLicenseReminder_wrapper() As Boolean
        bHasValidLicenseReminder_wrapper = bHasValidLicenseReminder_Office(False, False)
    End Function

    Public Function bHasValidLicense_wrapper() As Boolean
        bHasValidLicense_wrapper = bHasValidLicense()
    End Function

    Private Function dCountFormulaInstances(sFormulaToFind As String, Optional dStopCountingAt As Double = 0) As Double

        'Counts the number of cells referencing an add-in's formula on success;
        'otherwise returns 0.
        'disregards repetition within ranges (probably too difficult to code to ignore)
        'should also probably ignore cells contained within defined names
        Dim fRngAfterFirstFind As Excel.Range
        Dim uRng As Excel.Range, fRng As Excel.Range
        Dim calcVal As Long
        Dim wksT As Excel.Worksheet, wbkT As Excel.Workbook
        Dim dblCounts As Double
        Dim dblTotalCounts As Double
        dblTotalCounts = 0
        dblCounts = 0

        On Error GoTo FAILED3

        Dim bIsRangeFirstCell As Boolean
        Dim oApp As Object
        oApp = ExcelDna.Integration.ExcelDnaUtil.Application

        'Quickly evaluate formulas if key calcs are very large
        With oApp
            calcVal = .Calculation
            .ScreenUpdating = False
            If .Workbooks.Count > 0 And .Ready Then
                On Error Resume Next
                .Calculation = Excel.XlCalculation.xlCalculationManual
                On Error GoTo FAILED3
            End If
            .EnableEvents = False
        End With

        For Each wbkT In XL.Workbooks
            For Each wksT In wbkT.Worksheets
                dblCounts = 0
                On Error Resume Next
                uRng = wksT.UsedRange
                fRng = uRng
                bIsRangeFirstCell = False
                Do While Not fRng Is Nothing
                  If fRng.Cells.Count = 1 And bIsRangeFirstCell Then
                    ' Include the active cell in the
                    ' first search in case it contains
                    ' some search text.
                    fRng = uRng.Find(sFormulaToFind, fRng, Excel.XlFindLookIn.xlFormulas, Excel.XlLookAt.xlPart)
                  Else
                    ' Otherwise, don't search the
                    ' active cell.
                    fRng = uRng.Find(sFormulaToFind, , Excel.XlFindLookIn.xlFormulas, Excel.XlLookAt.xlPart)
                  End If
                  If fRng Is Nothing Then
                     bIsRangeFirstCell = False
                  Else
                    If dblCounts = 0 Then
                      dblCounts = dblCounts + 1
                      dblTotalCounts = dblTotalCounts + 1
                      If dStopCountingAt > 0 And dblTotalCounts > dStopCountingAt Then
                        GoTo ExitFuncWithNoErr3
                      End If
                      bIsRangeFirstCell = True
                      fRngAfterFirstFind = fRng
                    Else
                      If fRngAfterFirstFind.Address = fRng.Address Then
                        bIsRangeFirstCell = False
                        Exit Do
                      Else
                        dblCounts = dblCounts + 1
                        dblTotalCounts = dblTotalCounts + 1
                        If dStopCountingAt > 0 And dblTotalCounts > dStopCountingAt Then
                          GoTo ExitFuncWithNoErr3
                        End If
                        bIsRangeFirstCell = True
                      End If
                    End If
                  End If
                Loop
                On Error GoTo FAILED3
            Next wksT
        Next wbkT

ExitFuncWithNoErr3:

        If Not oApp Is Nothing Then
            With oApp
                .ScreenUpdating = True
                If .Workbooks.Count > 0 And .Ready Then
                    On Error Resume Next
                    .Calculation = calcVal
                    On Error GoTo FAILED3
                End If
                .EnableEvents = True
            End With
        End If

        dCountFormulaInstances = dblTotalCounts

        Exit Function

FAILED3:

        If Not oApp Is Nothing Then
            With oApp
                .ScreenUpdating = True
                If .Workbooks.Count > 0 And .Ready Then
                    On Error Resume Next
                    .Calculation = calcVal
                End If
                .EnableEvents = True
            End With
        End If

        dCountFormulaInstances = dblTotalCounts

    End Function

    Public Function sHasFormulaInstanceLicense_wrapper(sFormulaToFind As String) As String

        'Returns an empty string if:
        '1. There are formula instances in the active workbook but they are less than a maximum specified number,
        'or if a paid key is entered
        'Returns a message otherwise

        On Error GoTo FAILED5

        If bHasAlreadyPaidLicense() Then
            sHasFormulaInstanceLicense_wrapper = ""
        Else
            sHasFormulaInstanceLicense_wrapper = "The trial version cannot have multiple cells containing the " & sFormulaToFind & " formula. "

            If ((dCountFormulaInstances(sFormulaToFind, TW_LICENSE_TRIALFORMULAMAX) > 0) And TW_LICENSE_TRIALFORMULAMAX) Then
                MsgBox(sHasFormulaInstanceLicense_wrapper, vbExclamation, "Split Text XL")
            Else
                sHasFormulaInstanceLicense_wrapper = ""
            End If
        End If

        Exit Function

FAILED5:
        sHasFormulaInstanceLicense_wrapper = "Error while counting formula instances. Contact http://software-vendor.example. " & Err.Description

    End Function

    Public Function sHasValidCellMaxLicense_wrapper(dCatItemCount As Double) As String

        'Excel add-ins that are used without a license key
        'are limited to a certain maximum number of cells
        'per function per call.
        'Returns "" (empty string) if License key is entered
        'Returns an error message otherwise

        sHasValidCellMaxLicense_wrapper = "The trial version can process up to " & TW_LICENSE_TRIALARGITEMMAX & " items." & vbCrLf & "Please select less items and try again."
        If dCatItemCount <= TW_LICENSE_TRIALARGITEMMAX Or bHasAlreadyPaidLicense() Then sHasValidCellMaxLicense_wrapper = ""

    End Function

End Module
