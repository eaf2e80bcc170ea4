' Module twTemp's four public calls, as the add-in calls them, with the stand-in Excel from stubs/ as
' the host. The tests share the saved settings and the TEMP folder, so they run in turn (one class).
Public Class LicenceTests

    ' VB's Environ reads the environment once a process: TEMP and TMP keep this one folder throughout
    Private Shared ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "SplitText.Tests")
    ''' <summary>
    ''' The first licence call makes this folder under TEMP, and the tests delete it to leave the
    ''' trial.
    ''' </summary>
    Private Shared ReadOnly TrialFolder As String = Path.Combine(Temp, TW_LICENSE_TFLDR)
    ''' <summary>
    ''' xUnit builds the class again for each test, so every test gets a new host and runs the
    ''' constructor first.
    ''' </summary>
    Private ReadOnly App As New Excel.Application

    Public Sub New()
        Try
            ' DeleteSetting throws ArgumentException when the section was never saved, so each
            ' test starts with no saved settings.
            DeleteSetting("XLS1 ST System Array")
        Catch ex As ArgumentException
            'nothing saved yet
        End Try
        ' File.Delete does nothing when no file is there; it clears the file that the
        ' no-TEMP-folder test leaves at this path.
        If Directory.Exists(Temp) Then Directory.Delete(Temp, True)
        File.Delete(Temp)
        Directory.CreateDirectory(Temp)
        ' Both variables get the same path each time, so they stay correct however early Environ
        ' first reads them.
        Environment.SetEnvironmentVariable("TEMP", Temp)
        Environment.SetEnvironmentVariable("TMP", Temp)
        ' The host is set again here because one test replaces it with a bare Object.
        ExcelDna.Integration.ExcelDnaUtil.Application = App
    End Sub

    <Fact>
    Public Sub LicenceGate_TrialThenKeyPrompt()
        ' Two key replies: an invalid key, then an empty one, which still presses OK.
        Using dialogs As New Dialogs("abcd", "")
            Assert.True(bHasValidLicense_wrapper())
            ' A second call inside the trial also passes without any dialog.
            Assert.True(bHasValidLicense_wrapper())
            Assert.Empty(dialogs.Shown)
            Assert.True(Directory.Exists(TrialFolder))

            Directory.Delete(TrialFolder)
            Dim watch = Stopwatch.StartNew()
            Assert.False(bHasValidLicense_wrapper())
            ' The refusal takes at least six seconds, so the stopwatch spans the whole call.
            Assert.True(watch.Elapsed.TotalSeconds >= 6)
            Assert.Equal(3, dialogs.Shown.Count)
            Assert.StartsWith("SPLITTEXT: Your 'Split Text XL' is not licensed.", dialogs.Shown(0))
            Assert.StartsWith("SPLITTEXT: You typed an invalid license key.", dialogs.Shown(1))
            Assert.Equal("SPLITTEXT: Your SPLITTEXT formula is not licensed.", dialogs.Shown(2))
            ' The cursor must be back to default after the wait.
            Assert.Equal(Excel.XlMousePointer.xlDefault, App.Cursor)
        End Using
    End Sub

    <Fact>
    Public Sub Reminder_OnSomeTrialCalls_NotAfterTrial()
        Using dialogs As New Dialogs()
            For calls = 1 To 30
                Assert.False(bHasValidLicenseReminder_wrapper())
            Next
            ' Between 1 and 29 of the 30 calls means the reminder shows on some calls but not on
            ' all of them.
            Assert.InRange(dialogs.Shown.Count, 1, 29)
            Assert.All(dialogs.Shown, Sub(shown) Assert.StartsWith("REMINDER: 'Split Text XL' completed successfully!", shown))

            Dim count = dialogs.Shown.Count
            Directory.Delete(TrialFolder)
            ' Once the trial ends, the reminder call returns True and shows nothing more.
            Assert.True(bHasValidLicenseReminder_wrapper())
            Assert.Equal(count, dialogs.Shown.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FormulaInstances_ExcelSettingsRestored_ErrorReported()
        ' Two workbooks, each with two matching cells, one in capitals and one in lower case; Find
        ' matches in any case.
        For Each formula In {"=SPLITTEXT(B1)", "=splittext(B2)"}
            Dim sheet As New Excel.Worksheet
            sheet.SetFormula(1, 1, formula)
            sheet.SetFormula(2, 1, formula)
            Dim book As New Excel.Workbook
            book.Worksheets.Add(sheet)
            App.Workbooks.Add(book)
        Next
        Assert.Equal("", sHasFormulaInstanceLicense_wrapper("SPLITTEXT"))
        ' Counting must leave calculation, screen updating and events as the host had them.
        Assert.Equal(Excel.XlCalculation.xlCalculationAutomatic, App.Calculation)
        Assert.True(App.ScreenUpdating)
        Assert.True(App.EnableEvents)

        ' A bare Object has none of the members the count reads, so the calls fail and the error
        ' text comes back.
        ExcelDna.Integration.ExcelDnaUtil.Application = New Object
        Assert.StartsWith("Error while counting formula instances. ", sHasFormulaInstanceLicense_wrapper("SPLITTEXT"))
    End Sub

    <Fact>
    Public Sub ItemLimit_FiveInTrial()
        Assert.Equal("", sHasValidCellMaxLicense_wrapper(5))
        ' Five items is the trial's inclusive limit, so six is refused.
        Assert.Equal("The trial version can process up to 5 items." & vbCrLf & "Please select less items and try again.", sHasValidCellMaxLicense_wrapper(6))
    End Sub

    <Fact>
    Public Sub LicenceGate_NoTempFolder_Error6001BeforeKeyPrompt()
        'A file where the folder should be: VB's MkDir would make a missing one
        Directory.Delete(Temp)
        File.WriteAllText(Temp, "")
        ' A single empty reply answers the key prompt that follows the 6001 error.
        Using dialogs As New Dialogs("")
            Assert.False(bHasValidLicense_wrapper())
            Assert.Contains("Error while evaluating license status (6001).", dialogs.Shown(0))
            Assert.StartsWith("SPLITTEXT: Your 'Split Text XL' is not licensed.", dialogs.Shown(1))
        End Using
    End Sub

    <Fact>
    Public Sub KeyPrompts_StopAfterFourInvalidKeys()
        Using dialogs As New Dialogs("abcd", "abcd", "abcd", "abcd", "abcd")
            ' The call that brings the reminder also brings the key prompts, so the loop stops
            ' there.
            For calls = 1 To 60 'until the reminder comes
                Assert.False(bHasValidLicenseReminder_wrapper())
                If dialogs.Shown.Count > 0 Then Exit For
            Next
            Assert.Equal(5, dialogs.Shown.Count)
            ' The fifth record is the invalid-key message with the purchase text, after which that
            ' call shows no more prompts.
            Assert.StartsWith("SPLITTEXT: You typed an invalid license key." & vbCrLf & vbCrLf & "- SPLITTEXT  can be purchased on the web:", dialogs.Shown(4))
            Assert.Contains("/contact", dialogs.Shown(4))
        End Using

        ' After the trial the gate shows the same series of prompts, ending with the formula
        ' message.
        Directory.Delete(TrialFolder)
        Using dialogs As New Dialogs("abcd", "abcd", "abcd", "abcd", "abcd")
            Assert.False(bHasValidLicense_wrapper())
            Assert.Equal(5, dialogs.Shown.Count)
            Assert.Equal("SPLITTEXT: Your SPLITTEXT formula is not licensed.", dialogs.Shown(4))
        End Using
    End Sub

End Class
