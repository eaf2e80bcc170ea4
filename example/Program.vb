' Plays Excel, with the stand-in from stubs/, and the add-in's formula: one workbook whose
' first sheet holds the given formulas from A1 down, then the licence module's four calls.
Module Program

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("usage: Example.exe ITEMS [FORMULA...]")
            Environment.Exit(2)
        End If

        Dim sheet As New Excel.Worksheet
        For k = 1 To args.Length - 1
            sheet.SetFormula(k, 1, args(k))
        Next
        Dim book As New Excel.Workbook
        book.Worksheets.Add(sheet)
        Dim app As New Excel.Application
        app.Workbooks.Add(book)
        ExcelDna.Integration.ExcelDnaUtil.Application = app

        Console.WriteLine("bHasValidLicense_wrapper: " & bHasValidLicense_wrapper())
        Console.WriteLine("sHasValidCellMaxLicense_wrapper: """ & sHasValidCellMaxLicense_wrapper(CDbl(args(0))) & """")
        Console.WriteLine("sHasFormulaInstanceLicense_wrapper: """ & sHasFormulaInstanceLicense_wrapper("SPLITTEXT") & """")
        Console.WriteLine("bHasValidLicenseReminder_wrapper: " & bHasValidLicenseReminder_wrapper())
    End Sub

End Module
