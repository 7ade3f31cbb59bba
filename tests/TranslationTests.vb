''' <summary>Tests of Translation's public functions, called as a calling program calls them, on the example's samples.</summary>
Public Class TranslationTests
    Implements IDisposable

    ''' <summary>
    ''' This key's default value tells the code which Word version is installed. Tests write it to
    ''' imitate an install and delete it to imitate its absence.
    ''' </summary>
    Private Const WordKey As String = "Word.Application\CurVer"
    Private ReadOnly _translation As New Translation
    ''' <summary>
    ''' The two lists pair by index: "cat" becomes "dog" and "mat" becomes "rug".
    ''' </summary>
    Private ReadOnly _terms As New ArrayList From {"cat", "mat"}
    Private ReadOnly _replacements As New ArrayList From {"dog", "rug"}
    ''' <summary>
    ''' Run's timer sets this to the caption of the last form it closed. xUnit builds a new instance
    ''' for each test, so it starts as Nothing in each one.
    ''' </summary>
    Private _caption As String

    ''' <summary>Removes the Word version that a test wrote, as uninstalling Word would.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, so a Word version written by one test never reaches
        ' the next.
        SetWordVersion(Nothing)
    End Sub

    Private Shared Sub SetWordVersion(version As String)
        If version Is Nothing Then
            ' Passing False means no exception is thrown when the key is absent, so removing it
            ' twice is harmless.
            Registry.ClassesRoot.DeleteSubKeyTree(WordKey, False)
        Else
            Registry.ClassesRoot.CreateSubKey(WordKey).SetValue("", version)
        End If
    End Sub

    Private Shared Function Sample(name As String) As String
        ' Samples are found beside the test assembly, whatever the working directory is.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples", name)
    End Function

    ''' <summary>A row holding the file name and the field "Document" with the sample's bytes, or DBNull.</summary>
    Private Shared Function Row(fileName As String, Optional sampleName As String = Nothing) As DataRow
        Dim table As New DataTable
        table.Columns.Add("FileName", GetType(String))
        table.Columns.Add("Document", GetType(Byte()))
        ' Without sampleName the field holds DBNull, which is the empty-field case the Reports
        ' tests use.
        Return table.Rows.Add(fileName, If(sampleName Is Nothing, DBNull.Value, File.ReadAllBytes(Sample(sampleName))))
    End Function

    ''' <summary>
    ''' Runs a call while a timer closes any message box that it shows, so that a failing call ends
    ''' instead of waiting for a click; the box's caption is kept in _caption.
    ''' </summary>
    Private Function Run(Of T)(translate As Func(Of T)) As T
        ' A Tick event marks this as a Windows Forms timer. It fires through the message loop,
        ' which a modal message box keeps running while translate waits on it.
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        ' ToList takes a copy first, because closing a form
                                        ' changes OpenForms during the loop.
                                        For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                                            _caption = box.Text
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            ' Returning from inside Using disposes the timer once translate returns, so no later
            ' form is closed.
            Return translate()
        End Using
    End Function

    ''' <summary>Runs a call on another thread and fails if it has not returned within 30 seconds.</summary>
    Private Shared Function Finishes(Of T)(translate As Func(Of T)) As T
        ' The call runs on a pool thread with no timer. If a search keeps finding the text it just
        ' inserted, the call fails after 30 seconds instead of hanging.
        Dim running = Task.Run(translate)
        ' Wait returns False on timeout. Result rethrows any failure of the call, wrapped in an
        ' AggregateException.
        Assert.True(running.Wait(30000), "The call did not return.")
        Return running.Result
    End Function

    <Fact>
    Public Sub TranslateStringField_ReplacesEveryMatchAndAddsToTheCounters()
        ' Nonzero starting values show that the counters are added to. Three matches (two "cat",
        ' one "mat") take found from 5 to 8 and translated from 7 to 10.
        Dim found = 5, translated = 7
        Dim result = Run(Function() _translation.TranslateStringField("The cat sat on the mat by the cat.", _terms, _replacements, found, translated))
        Assert.Equal("The dog sat on the rug by the dog.", result)
        Assert.Equal(8, found)
        Assert.Equal(10, translated)
        ' A replacement that holds its own term is not searched again.
        Assert.Equal("A black cat and a black cat.", Finishes(Function() _translation.TranslateStringField("A cat and a cat.", New ArrayList From {"cat"}, New ArrayList From {"black cat"}, found, translated)))
        ' The two "cat" matches add 2 to the 8 left by the first call. The inserted "black cat" is
        ' not matched again.
        Assert.Equal(10, found)
    End Sub

    <Fact>
    Public Sub TranslateStringField_GivesRtfBackForRtf()
        Dim found = 0, translated = 0
        Dim result = Run(Function() _translation.TranslateStringField(File.ReadAllText(Sample("sample.rtf")), _terms, _replacements, found, translated))
        Assert.StartsWith("{\rtf", result)
        Assert.Contains("The dog sat on the rug.", result)
    End Sub

    <Fact>
    Public Sub TranslateStringField_ReportsANullText()
        Dim found = 0, translated = 0
        ' A Nothing text gives "" and a message box whose caption names the function.
        Assert.Equal("", Run(Function() _translation.TranslateStringField(Nothing, _terms, _replacements, found, translated)))
        Assert.Equal("Error in TranslateStringField", _caption)
    End Sub

    <Fact>
    Public Sub TranslateRTFBinaryField_TranslatesAnRtfFileInPlace()
        Dim found = 0, translated = 0
        ' The returned string is the path of the translated file, which is read back as RTF below.
        Dim translatedFile = Run(Function() _translation.TranslateRTFBinaryField(Row("sample.rtf", "sample.rtf"), "Document", _terms, _replacements, found, translated))
        Using box As New RichTextBox With {.Rtf = File.ReadAllText(translatedFile)}
            ' RichTextBox.Text separates lines with vbLf. Trim drops the trailing line break.
            Assert.Equal("The dog sat on the rug." & vbLf & "A black dog, a red rug.", box.Text.Trim())
        End Using
        ' The sample holds two "cat" and two "mat", so both counters reach 4.
        Assert.Equal(4, found)
        Assert.Equal(4, translated)
        ' A replacement that holds its own term is not searched again.
        translatedFile = Finishes(Function() _translation.TranslateRTFBinaryField(Row("sample.rtf", "sample.rtf"), "Document", New ArrayList From {"cat"}, New ArrayList From {"black cat"}, found, translated))
        Using box As New RichTextBox With {.Rtf = File.ReadAllText(translatedFile)}
            Assert.Equal("The black cat sat on the mat." & vbLf & "A black black cat, a red mat.", box.Text.Trim())
        End Using
        ' Two "cat" matches take found from 4 to 6. Each "black cat" is inserted once, so the
        ' second line reads "black black cat" and does not grow further.
        Assert.Equal(6, found)
    End Sub

    <Fact>
    Public Sub TranslateRTFBinaryField_ReportsAnEmptyField()
        Dim found = 0, translated = 0
        Assert.Equal("", Run(Function() _translation.TranslateRTFBinaryField(Row("sample.rtf"), "Document", _terms, _replacements, found, translated)))
        Assert.Equal("Error in TranslateRTFBinaryField", _caption)
    End Sub

    <Theory>
    <InlineData("Word.Application.12")>
    <InlineData("Word.Application.9")>
    Public Sub TranslateRTFBinaryField_TranslatesADocxThroughWord(version As String)
        ' Both the Word 12 and the Word 9 installs are expected to give the same result.
        SetWordVersion(version)
        Dim found = 1, translated = 2
        ' The upper-case name checks that the extension is matched regardless of case. The
        ' returned file is still ".docx".
        Dim translatedFile = Run(Function() _translation.TranslateRTFBinaryField(Row("SAMPLE.DOCX", "sample.docx"), "Document", _terms, _replacements, found, translated))
        Assert.Equal(".docx", Path.GetExtension(translatedFile))
        Using document = Packaging.WordprocessingDocument.Open(translatedFile, False)
            ' InnerText joins the paragraphs with no separator, hence "rug.A".
            Assert.Equal("The dog sat on the rug.A black dog, a red rug.", document.MainDocumentPart.Document.Body.InnerText)
        End Using
        ' The counters keep their starting 1 and 2, so the Word path does not add to them.
        Assert.Equal(1, found)
        Assert.Equal(2, translated)
    End Sub

    <Fact>
    Public Sub TranslateRTFBinaryField_ReportsAMissingWord()
        SetWordVersion(Nothing)
        Dim found = 0, translated = 0
        Assert.Equal("", Run(Function() _translation.TranslateRTFBinaryField(Row("sample.docx", "sample.docx"), "Document", _terms, _replacements, found, translated)))
        Assert.Equal("Error in TranslateRTFBinaryField", _caption)
    End Sub

    <Fact>
    Public Sub iCheck_Office_Version_Installed_MapsTheVersionsEnding()
        ' The expected codes are: 9 gives 1, 12 gives 2, 14 and 16 give 3, and 7 or no key gives
        ' 0.
        For Each expected In {("Word.Application.9", 1), ("Word.Application.12", 2), ("Word.Application.14", 3), ("Word.Application.16", 3), ("Word.Application.7", 0), (Nothing, 0)}
            SetWordVersion(expected.Item1)
            Assert.Equal(expected.Item2, Run(Function() _translation.iCheck_Office_Version_Installed(WordKey)))
        Next
    End Sub

    <Fact>
    Public Sub TranslateExcelBinaryField_TranslatesAndProtectsEverySheet()
        Dim found = 1, translated = 1
        Dim translatedFile = Run(Function() _translation.TranslateExcelBinaryField(Row("sample.xls", "sample.xls"), "Document", _terms, _replacements, found, translated))
        Dim workbook = NPOI.SS.UserModel.WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(translatedFile)))
        Dim prices = workbook.GetSheet("Prices"), notes = workbook.GetSheet("Notes")
        Assert.Equal({"dog food", "dog and dog", "rug", "the dog on the rug"},
                     {prices.GetRow(0).GetCell(0).StringCellValue, prices.GetRow(0).GetCell(1).StringCellValue,
                      prices.GetRow(1).GetCell(0).StringCellValue, notes.GetRow(0).GetCell(0).StringCellValue})
        Assert.True(prices.Protect AndAlso notes.Protect)
        ' Six matches across the two sheets (1+2+1+2) take found from 1 to 7.
        Assert.Equal(7, found)
        Assert.Equal(7, translated)
    End Sub

    <Fact>
    Public Sub TranslateExcelBinaryField_ReportsAnEmptyField()
        Dim found = 0, translated = 0
        Assert.Equal("", Run(Function() _translation.TranslateExcelBinaryField(Row("sample.xls"), "Document", _terms, _replacements, found, translated)))
        Assert.Equal("Error in TranslateExcelBinaryField", _caption)
    End Sub

    <Fact>
    Public Sub CreateTern_ConfiguresTheEditor()
        Dim editor = _translation.CreateTern()
        Assert.Equal(DockStyle.Fill, editor.Dock)
        Assert.False(editor.TabStop)
        ' Both means the Tern ended with VertScrollBar and HorzScrollBar set.
        Assert.Equal(RichTextBoxScrollBars.Both, editor.ScrollBars)
    End Sub

End Class
