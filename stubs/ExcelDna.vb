' Stand-in for Excel-DNA's ExcelDna.Integration, which no registry here serves:
' only what module twTemp calls. The code that plays the host sets Application.
Namespace ExcelDna.Integration

    Public Class ExcelDnaUtil
        ' The running Excel, as the add-in sees it
        Public Shared Property Application As Object
    End Class

End Namespace
