' Stand-in for SpreadsheetGear, a commercial workbook library that no registry serves. Its interfaces
' are classes here, each handing the real reading, editing, protecting and writing of .xls and .xlsx
' files on to NPOI. Only the members that Translation.vb calls are here.
Namespace SpreadsheetGear

    Public Enum LookAt
        Whole = 0
        Part = 1
    End Enum

    Public Enum SearchOrder
        ByRows = 0
        ByColumns = 1
    End Enum

    Public Class Factory
        ''' <summary>Opens the workbook file whatever its format.</summary>
        Public Shared Function GetWorkbook(filename As String, formatProvider As IFormatProvider) As IWorkbook
            Return New IWorkbook(filename)
        End Function
    End Class

    Public Class IWorkbook
        Private ReadOnly _path As String
        Private ReadOnly _workbook As NPOI.SS.UserModel.IWorkbook

        Friend Sub New(path As String)
            _path = path
            _workbook = NPOI.SS.UserModel.WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(path)))
        End Sub

        Public ReadOnly Property Worksheets As IWorksheets
            Get
                Return New IWorksheets(_workbook)
            End Get
        End Property

        ''' <summary>Writes the workbook back to the file it came from, in its own format.</summary>
        Public Sub Save()
            Using stream = File.Create(_path)
                _workbook.Write(stream)
            End Using
        End Sub
    End Class

    Public Class IWorksheets
        Private ReadOnly _workbook As NPOI.SS.UserModel.IWorkbook

        Friend Sub New(workbook As NPOI.SS.UserModel.IWorkbook)
            _workbook = workbook
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _workbook.NumberOfSheets
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As IWorksheet
            Get
                Return New IWorksheet(_workbook.GetSheetAt(index))
            End Get
        End Property
    End Class

    Public Class IWorksheet
        Private ReadOnly _sheet As NPOI.SS.UserModel.ISheet

        Friend Sub New(sheet As NPOI.SS.UserModel.ISheet)
            _sheet = sheet
        End Sub

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return _sheet.Protect
            End Get
        End Property

        Public Sub Protect(password As String)
            _sheet.ProtectSheet(password)
        End Sub

        Public Sub Unprotect(password As String)
            _sheet.ProtectSheet(Nothing)
        End Sub

        Public ReadOnly Property Cells As IRange
            Get
                Return New IRange(_sheet)
            End Get
        End Property
    End Class

    ''' <summary>All the cells of one sheet.</summary>
    Public Class IRange
        Private ReadOnly _sheet As NPOI.SS.UserModel.ISheet

        Friend Sub New(sheet As NPOI.SS.UserModel.ISheet)
            _sheet = sheet
        End Sub

        ''' <summary>Replaces what in the text of every text cell; returns the number of replacements made.</summary>
        Public Function Replace(what As String, replacement As String, lookAt As LookAt, searchOrder As SearchOrder, matchCase As Boolean) As Integer
            Dim pattern = Regex.Escape(what)
            If lookAt = LookAt.Whole Then pattern = "\A" & pattern & "\z"
            Dim finder As New Regex(pattern, If(matchCase, RegexOptions.None, RegexOptions.IgnoreCase))
            Dim count = 0
            For rowIndex = _sheet.FirstRowNum To _sheet.LastRowNum
                Dim row = _sheet.GetRow(rowIndex)
                If row Is Nothing Then Continue For
                For Each cell In row.Cells
                    If cell.CellType <> NPOI.SS.UserModel.CellType.String Then Continue For
                    Dim hits = finder.Matches(cell.StringCellValue).Count
                    If hits > 0 Then cell.SetCellValue(finder.Replace(cell.StringCellValue, replacement.Replace("$", "$$")))
                    count += hits
                Next
            Next
            Return count
        End Function
    End Class

End Namespace

Namespace SpreadsheetGear.Windows.Forms

    ''' <summary>The control that shows the active workbook; GetLock and ReleaseLock take and release its lock.</summary>
    Public Class WorkbookView
        Inherits Control

        Private ReadOnly _lock As New Object
        Public Property ActiveWorkbook As IWorkbook

        Public Sub GetLock()
            Threading.Monitor.Enter(_lock)
        End Sub

        Public Sub ReleaseLock()
            Threading.Monitor.Exit(_lock)
        End Sub
    End Class

End Namespace
