' Stand-in for Excel as the add-in sees it (Microsoft.Office.Interop.Excel, which no
' registry here serves, and Excel itself, which does not run here): only what module
' twTemp calls, with Excel's own enum values. A sheet holds formulas by (row, column).
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlMousePointer
        xlDefault = -4143
        xlWait = 2
    End Enum

    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum

    Public Enum XlFindLookIn
        xlFormulas = -4123
    End Enum

    Public Enum XlLookAt
        xlPart = 2
    End Enum

    Public Class Application
        Public Property DisplayAlerts As Boolean = True
        Public Property Cursor As XlMousePointer = XlMousePointer.xlDefault
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property Ready As Boolean = True
        Public ReadOnly Property Workbooks As New List(Of Workbook)

        ' Blocks until the given time
        Public Function Wait(Time As Object) As Boolean
            Dim left As TimeSpan = CDate(Time) - Now
            If left > TimeSpan.Zero Then Threading.Thread.Sleep(left)
            Return True
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Worksheets As New List(Of Worksheet)
    End Class

    Public Class Worksheet
        Friend ReadOnly Formulas As New SortedDictionary(Of (Row As Integer, Column As Integer), String)

        ' The host's way to put a formula into a cell
        Public Sub SetFormula(Row As Integer, Column As Integer, Formula As String)
            Formulas((Row, Column)) = Formula
        End Sub

        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(Me, Formulas.Keys.ToList())
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly Sheet As Worksheet
        Private ReadOnly Keys As List(Of (Row As Integer, Column As Integer))

        Friend Sub New(Sheet As Worksheet, Keys As List(Of (Row As Integer, Column As Integer)))
            Me.Sheet = Sheet
            Me.Keys = Keys
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Keys.Count
            End Get
        End Property

        ' "$A$1" form of the first cell: the add-in reads it only on the one-cell ranges that Find returns
        Public ReadOnly Property Address As String
            Get
                Return "$" & ColumnName(Keys(0).Column) & "$" & Keys(0).Row
            End Get
        End Property

        Private Shared Function ColumnName(Column As Integer) As String
            Return If(Column > 26, ColumnName((Column - 1) \ 26), "") & ChrW(AscW("A") + (Column - 1) Mod 26)
        End Function

        ' The next cell, in row order after After (else after the range's first cell) and wrapping round,
        ' whose formula contains What in any case, as xlFormulas with xlPart does; Nothing when none does
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing) As Range
            Dim found = Keys.Where(Function(k) Sheet.Formulas(k).IndexOf(CStr(What), StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            If found.Count = 0 Then Return Nothing
            Dim start = If(After Is Nothing, Keys(0), CType(After, Range).Keys(0))
            Dim cell = found.Where(Function(k) k.CompareTo(start) > 0).DefaultIfEmpty(found(0)).First()
            Return New Range(Sheet, New List(Of (Row As Integer, Column As Integer)) From {cell})
        End Function
    End Class

End Namespace
