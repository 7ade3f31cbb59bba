Imports System.Windows.Forms
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text.RegularExpressions
Imports SubSystems.TE
Imports System.Reflection.Missing
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports SpreadsheetGear

''' <summary>
''' Replaces each search term with the replacement at the same index in a parallel list. It works on
''' a plain or RTF string, on an RTF or .docx file stored in a DataRow field, or on a workbook
''' stored in a DataRow field. Strings and RTF files go through one shared Tern editor that searches
''' match by match; .docx files are edited through Word automation, using the interop chosen by the
''' registry version check; workbooks are edited sheet by sheet with SpreadsheetGear. Binary fields
''' are first written to a uniquely named temporary file, translated in place, and that file's path
''' is returned. Found and translated counts are added to the caller's ByRef counters and never
''' reset here, and every public translator catches its own errors, shows a message box and returns
''' an empty string.
''' </summary>
Public Class Translation

#Region "Global"

    ''' <summary>
    ''' One Tern, built by the constructor, is reused by every string and RTF translation; each call
    ''' overwrites its Data, so two translations must not run at once on the same instance.
    ''' </summary>
    Private _tempTern As Tern

    ''' <summary>Word App</summary>
    Private WordApp As Microsoft.Office.Interop.Word.Application = Nothing

    ''' <summary>Word Document</summary>
    Private WordDoc As Microsoft.Office.Interop.Word.Document = Nothing

    ''' <summary>Word v9 App</summary>
    Private wordApp9 As Old.Word9.Interop.Application = Nothing

    ''' <summary>Word v9 Document</summary>
    Private wordDoc9 As Old.Word9.Interop.Document = Nothing

    ''' <summary>Indicates whether a translated Word file is currently open.</summary>
    Private isOpenFile As Boolean = False

    ''' <summary>Word Version number.</summary>
    Private wordVersion As Integer = -1


#End Region

    Public Sub New()
        ' The editor must exist before any translate call, because TranslateStringField and the
        ' RTF branch use it without checking for Nothing.
        _tempTern = CreateTern()
    End Sub


#Region "TranslateStringField"
    ''' <summary>translates the given string using the passed search/replace lists. </summary>
    ''' <param name="text">Text to search.</param>
    ''' <param name="srchArrayList">Array of search strings.</param>
    ''' <param name="repArrayList">Array of replace strings.</param>
    ''' <param name="noOfFound">Return value - number of items that were found.</param>
    ''' <param name="noOfTranslated">Return value - number of items that were translated.</param>
    ''' <returns>The translated string.</returns>
    ''' <remarks></remarks>
    Public Function TranslateStringField(ByVal text As String, ByVal srchArrayList As ArrayList, _
                                        ByVal repArrayList As ArrayList, ByRef noOfFound As Integer, _
                                        ByRef noOfTranslated As Integer) As String
        'Replace the content of the tern with the passed in text, then loop and translte it one by one.
        'There will be not save or close file actions.
        Dim blnIsRTFbyte As Boolean
        Dim intSearchOptions As Integer
        Dim blnInitialSearch As Boolean
        Dim lngSearchResult As Integer

        Try

            ' Whether the RTF header appears anywhere in the input decides which output format is
            ' set before Data is read back.
            If text.Contains("{\rtf") Then blnIsRTFbyte = True

            ' Loading the text replaces whatever the shared editor held from an earlier call.
            _tempTern.Data = text

            ' The same option value is used for every term here and by the RTF file path below.
            intSearchOptions = 19

            ' Terms are processed in list order, so a later term is searched in text already
            ' changed by earlier replacements; repArrayList needs at least as many items as
            ' srchArrayList.
            For intCount As Integer = 0 To srchArrayList.Count - 1

                blnInitialSearch = True
                lngSearchResult = 0
                Do

                    ' The first search starts at position 0 and later ones start just past the
                    ' inserted replacement. Example: "cat" found at 10 is replaced over positions
                    ' 10 to 12 by "dog", and the next search starts at 13.
                    If blnInitialSearch Then
                        'Find the first occurrence
                        blnInitialSearch = False
                        lngSearchResult = _tempTern.TerSearchReplace2(srchArrayList(intCount).ToString(), "", intSearchOptions, lngSearchResult, 0)


                    Else
                        lngSearchResult = _tempTern.TerSearchReplace2(srchArrayList(intCount).ToString(), "", intSearchOptions, lngSearchResult + repArrayList(intCount).ToString().Length, 0)

                    End If
                    ' A result below zero means this term has no further match and ends its loop.
                    If lngSearchResult > -1 Then
                        ' Found and translated both rise by one per match, adding to whatever the
                        ' caller passed in.
                        noOfFound = noOfFound + 1

                        'Replace the word
                        _tempTern.TerSearchReplace2("", repArrayList(intCount).ToString(), 4, lngSearchResult, lngSearchResult + srchArrayList(intCount).ToString().Length - 1)
                        noOfTranslated = noOfTranslated + 1

                        'We have a match so continue looking

                    Else
                        'No more matches move on to the next word
                        Exit Do
                    End If
                Loop While True
            Next

            If blnIsRTFbyte Then
                _tempTern.TerSetOutputFormat(2)
            Else
                _tempTern.TerSetOutputFormat(0)
            End If

            ' Data is read after the output format is set, so it comes back in that format.
            Return _tempTern.Data

        Catch ex As Exception
            ' Any failure shows a message and yields an empty string in place of the translated
            ' text.
            MessageBox.Show(ex.Message, "Error in TranslateStringField", MessageBoxButtons.OK, MessageBoxIcon.Error, _
                     MessageBoxDefaultButton.Button1)
            Return String.Empty
        End Try

    End Function
#End Region

    Public Function TranslateRTFBinaryField(ByVal dtRow As DataRow, ByVal fieldName As String, ByVal srchArrayList As ArrayList, _
                                            ByVal repArrayList As ArrayList, ByRef noOfFound As Integer, _
                                            ByRef noOfTranslated As Integer) As String
        'returns the file that was created
        'Create file >> translate >> save to file
        Dim intSearchOptions As Integer
        Dim blnInitialSearch As Boolean
        Dim lngSearchResult As Integer
        Dim strTemp As String
        Dim replaceString As String
        Dim searchString As String
        Dim Idx As Integer
        Dim ext As String

        Try
            ' Clears the shared editor so text from a previous string translation is not carried
            ' into this file.
            _tempTern.Data = ""

            ' Version code 0 means no Word was found, 1 selects the Word9 interop, 3 also skips
            ' file validation, and any other value uses the current interop; it is read on every
            ' call even though only the .docx branch uses it.
            wordVersion = iCheck_Office_Version_Installed("Word.Application\CurVer")

            '' Default is rtf file
            ext = ".rtf"

            ' Any file name containing ".docx", in any letter case, is handled through Word;
            ' everything else is read as RTF by the Tern editor, which needs no Office install.
            If dtRow("FileName").ToString.ToLower.Contains(".docx") = True Then
                ext = ".docx"

                If wordVersion = 0 Then
                    ' Err.Raise throws inside the Try, so the missing-Office case ends in the same
                    ' message box and empty return.
                    Err.Raise(Number:=404, _
                    Description:="There is no Microsoft Office application installed on the computer." & ControlChars.CrLf & "Please, install Microsoft Office 2000 or later first in order to use this feature.")
                End If

            End If

            ' The field's bytes land in a new temp file whose extension decides how it is opened.
            strTemp = WriteBLOBToTempDir(dtRow, fieldName, ext)

            If ext = ".rtf" Then


                ' A failed read is turned into an exception so the catch reports it and returns
                ' empty.
                If _tempTern.ReadTerFile(strTemp) = False Then
                    Throw New Exception()
                End If

                intSearchOptions = 19

                ' Same match-by-match loop as TranslateStringField, applied to the loaded file
                ' instead of a string.
                For Idx = 0 To srchArrayList.Count - 1

                    blnInitialSearch = True
                    lngSearchResult = 0
                    Do

                        If blnInitialSearch Then
                            'Find the first occurrence
                            blnInitialSearch = False
                            lngSearchResult = _tempTern.TerSearchReplace2(srchArrayList(Idx).ToString(), "", intSearchOptions, lngSearchResult, 0)


                        Else
                            lngSearchResult = _tempTern.TerSearchReplace2(srchArrayList(Idx).ToString(), "", intSearchOptions, lngSearchResult + repArrayList(Idx).ToString().Length, 0)

                        End If
                        If lngSearchResult > -1 Then
                            noOfFound = noOfFound + 1

                            'Replace the word
                            _tempTern.TerSearchReplace2("", repArrayList(Idx).ToString(), 4, lngSearchResult, lngSearchResult + srchArrayList(Idx).ToString().Length - 1)
                            noOfTranslated = noOfTranslated + 1

                            'We have a match so continue looking

                        Else
                            'No more matches move on to the next word
                            Exit Do
                        End If
                    Loop While True
                Next
                ' Output format 2 is set before saving, the same value TranslateStringField uses
                ' for RTF input.
                _tempTern.TerSetOutputFormat(2)


                ' Overwrites the temp file in place; its path is what this function returns.
                _tempTern.SaveTerFile(strTemp)
                '' doc file
            Else
                ' Err.Raise throws into the outer catch, so a missing temp file ends as a message
                ' and an empty return.
                If File.Exists(strTemp) = False Then
                    Err.Raise(404, Description:="Cannot find temporary file.")

                End If

                ' Version 1 goes through the Word9 interop; the application object is created only
                ' if none is held.
                If wordVersion = 1 Then
                    If wordApp9 Is Nothing Then
                        wordApp9 = New Old.Word9.Interop.Application
                    End If
                    wordDoc9 = wordApp9.Documents.Open(strTemp)
                    ' Marks that a document is open from here until the branch closes it.
                    isOpenFile = True
                    For Idx = 0 To srchArrayList.Count - 1

                        searchString = srchArrayList(Idx).ToString
                        replaceString = repArrayList(Idx).ToString


                        ' Replace-all handles every occurrence of one term in a single call,
                        ' unlike the Tern loop, so the counters are not updated on this path.
                        With wordDoc9.Content.Find()
                            ' Replace all occurrences of the search string.

                            .Execute(searchString, , , , , , , , , replaceString, Old.Word9.Interop.WdReplace.wdReplaceAll)
                        End With

                        ' Runs replace-all of two spaces with one for as long as any double space
                        ' remains, so a run of four spaces becomes one after two passes; this runs
                        ' after each term.
                        While wordDoc9.Content.Find.Execute("  ", , , , , , , Old.Word9.Interop.WdFindWrap.wdFindContinue)

                            With wordDoc9.Content.Find
                                ' replace double space with one space.

                                .Execute("  ", , , , , , , Old.Word9.Interop.WdFindWrap.wdFindContinue, , " ", Old.Word9.Interop.WdReplace.wdReplaceAll)

                            End With

                        End While
                    Next
                    ' Save writes back to the temp file path opened above.
                    wordDoc9.Save()

                    wordDoc9.Close()

                Else

                    If WordApp Is Nothing Then
                        WordApp = New Microsoft.Office.Interop.Word.Application
                        ' File validation is skipped only for version 3, and only when the
                        ' application is first created.
                        If wordVersion = 3 Then WordApp.FileValidation = Microsoft.Office.Core.MsoFileValidationMode.msoFileValidationSkip
                    End If
                    WordDoc = WordApp.Documents.Open(strTemp)
                    isOpenFile = True
                    ' Same per-term replace-all and space collapsing as the Word9 branch, through
                    ' the current interop.
                    For Idx = 0 To srchArrayList.Count - 1

                        searchString = srchArrayList(Idx).ToString
                        replaceString = repArrayList(Idx).ToString


                        With WordDoc.Content.Find()
                            ' Replace all occurrences of the search string.

                            .Execute(searchString, , , , , , , , , replaceString, Microsoft.Office.Interop.Word.WdReplace.wdReplaceAll)
                        End With

                        While WordDoc.Content.Find.Execute("  ", , , , , , , Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue)

                            With WordDoc.Content.Find
                                ' replace double space with one space.

                                .Execute("  ", , , , , , , Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue, , " ", Microsoft.Office.Interop.Word.WdReplace.wdReplaceAll)

                            End With

                        End While
                    Next
                    WordDoc.Save()

                    WordDoc.Close()


                End If

                ' Cleared once whichever document was opened has been closed.
                isOpenFile = False

                ' Both applications are quit and released after every .docx file, so the next call
                ' starts a new Word instance; errors while quitting are ignored.
                Try
                    WordDoc = Nothing
                    wordDoc9 = Nothing
                    If Not WordApp Is Nothing Then
                        WordApp.Quit()
                    End If
                    If Not wordApp9 Is Nothing Then
                        wordApp9.Quit()
                    End If


                    WordApp = Nothing
                    wordApp9 = Nothing
                Catch oErr As Exception

                End Try


            End If


            ' Turns an empty temp path into an error, reported through the catch like the others.
            If strTemp.Trim = "" Then
                Err.Raise(Number:=404, _
                Description:="Missing temporary file - No file generated.")
            End If

            Return strTemp
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error in TranslateRTFBinaryField", MessageBoxButtons.OK, MessageBoxIcon.Error, _
                     MessageBoxDefaultButton.Button1)
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Reads the default value of the given key under HKEY_CLASSES_ROOT and maps its ending to a
    ''' code: 1, 2 or 3, or 0 when the key is missing, nothing matches or reading fails. Patterns
    ''' are tried in order and the first match wins. A value ending in 8 or 9 (so also 18 or 19)
    ''' gives 1, one ending in 10 to 12 gives 2, and one ending in 14 to 17 gives 3.
    ''' </summary>
    Public Function iCheck_Office_Version_Installed(ByVal subKeyStr As String) As Integer

        Dim ActiveRegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim regEntryName As String = String.Empty ' Name of the default value
        Dim regValue As String = String.Empty ' Value of the default value
        Dim word9Pattern As String = "[8-9]$"
        Dim word10Pattern As String = "1[0-2]$"
        Dim word14Pattern As String = "1[4-9]$"

        iCheck_Office_Version_Installed = 0
        Try
            ' The registry key for Microsoft Word varies by version
            ActiveRegKey = Registry.ClassesRoot.OpenSubKey(subKeyStr, False)
            If (ActiveRegKey Is Nothing) Then
                iCheck_Office_Version_Installed = 0
                Exit Function
            End If
            ' An empty name reads the key's default value.
            regValue = ActiveRegKey.GetValue(regEntryName)
            ' Search to see what version is installed 
            If Regex.IsMatch(regValue, word9Pattern) Then
                iCheck_Office_Version_Installed = 1
                Exit Function
            ElseIf Regex.IsMatch(regValue, word10Pattern) Then
                iCheck_Office_Version_Installed = 2
                Exit Function
            ElseIf Regex.IsMatch(regValue, word14Pattern) Then
                iCheck_Office_Version_Installed = 3
                Exit Function
            Else
                iCheck_Office_Version_Installed = 0
                Exit Function
            End If
        Catch ex As System.Exception
            ' A failure shows the full exception text and reports 0, which TranslateRTFBinaryField
            ' treats as no Office installed.
            MsgBox(ex.ToString)
            Return 0
        Finally
            ' The key is closed on every exit, including the early Exit Function paths.
            If Not ActiveRegKey Is Nothing Then
                ActiveRegKey.Close()
            End If
        End Try
    End Function

    ''' <summary>Translates the given BLOB excel file using the passed search/replace lists. </summary>
    ''' <returns>Returns the translated file.</returns>
    ''' <remarks></remarks>
    Public Function TranslateExcelBinaryField(ByVal dtRow As DataRow, ByVal fieldName As String, ByVal srchArrayList As ArrayList, _
                                            ByVal repArrayList As ArrayList, ByRef noOfFound As Integer, _
                                            ByRef noOfTranslated As Integer) As String

        Dim rng As IRange
        Dim foundItems As Integer
        Dim strTemp As String
        Dim wBook As IWorkbook
        Dim vWbook As SpreadsheetGear.Windows.Forms.WorkbookView = Nothing

        Try

            ' The field is always written with the ".xls" extension, whatever its stored file
            ' name.
            strTemp = WriteBLOBToTempDir(dtRow, fieldName, ".xls")

            vWbook = New SpreadsheetGear.Windows.Forms.WorkbookView

            ' The view's lock is held for all workbook access below; Finally releases it and disposes the
            ' view.
            vWbook.GetLock()

            wBook = Factory.GetWorkbook(strTemp, System.Globalization.CultureInfo.CurrentCulture)

            vWbook.ActiveWorkbook = wBook


            'This is all we need to do to update the Excel file
            For Idx As Integer = 0 To srchArrayList.Count - 1
                ' Terms are the outer loop and sheets the inner, so Replace runs once per term per
                ' sheet; two terms and three sheets give six calls.
                For iSheetIndex As Integer = 0 To vWbook.ActiveWorkbook.Worksheets.Count - 1
                    Dim vWksht As IWorksheet = vWbook.ActiveWorkbook.Worksheets(iSheetIndex)

                    ' Protected sheets are unlocked with the fixed password before replacing,
                    ' since Replace edits their cells.
                    If vWksht.ProtectContents Then
                        vWksht.Unprotect("9957")
                    End If
                    rng = vWksht.Cells

                    ' Matches any part of a cell's content; the count Replace returns is added to
                    ' both counters.
                    foundItems = rng.Replace(srchArrayList(Idx).ToString(), repArrayList(Idx).ToString(), _
                                LookAt.Part, SearchOrder.ByRows, True)
                    noOfFound = noOfFound + foundItems
                    noOfTranslated = noOfTranslated + foundItems


                Next
            Next

            ' Every sheet is protected with the same password before saving, including sheets that
            ' were not protected when loaded.
            For iSheetIndex As Integer = 0 To vWbook.ActiveWorkbook.Worksheets.Count - 1
                Dim vWksht As IWorksheet = vWbook.ActiveWorkbook.Worksheets(iSheetIndex)
                vWksht.Protect("9957")
            Next

            ' Saves back to the temp file whose path is returned.
            vWbook.ActiveWorkbook.Save()

            Return strTemp
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error in TranslateExcelBinaryField", MessageBoxButtons.OK, MessageBoxIcon.Error, _
                     MessageBoxDefaultButton.Button1)
            Return String.Empty
        Finally
            vWbook.ReleaseLock()
            vWbook.Dispose()
        End Try

    End Function

    ''' <summary>Writes binary data to a file with the given name in the temp directory.</summary>
    Private Function WriteBLOBToTempDir(ByVal dtRow As DataRow, ByVal fieldName As String, ByVal fileExt As String) As String
        Dim bytBLOB() As Byte = Nothing
        Dim lngUpper As Long
        Dim fileId As String
        Dim strTemp As String
        Dim objBinaryWriter As FileStream = Nothing

        Try
            ' The cast fails for a null or non-binary field, and the catch then returns an empty
            ' path.
            bytBLOB = CType(dtRow(fieldName), Byte())
            ' UBound + 1 is the byte count: a 1024-byte field has UBound 1023, and 1024 bytes are
            ' written.
            lngUpper = UBound(bytBLOB)

            ' A new GUID per call gives each translation its own file name in the temp directory.
            fileId = System.Guid.NewGuid.ToString()

            strTemp = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & fileId & fileExt
            ' FileMode.Create replaces any existing file of the same name.
            objBinaryWriter = New FileStream(strTemp, FileMode.Create, FileAccess.Write)
            objBinaryWriter.Write(bytBLOB, 0, CInt(lngUpper + 1))
            objBinaryWriter.Close()

            Return strTemp
        Catch ex As Exception
            ' Any failure closes the file and yields an empty path, which callers receive instead of
            ' a file name.
            If Not objBinaryWriter Is Nothing Then objBinaryWriter.Close()
            Return String.Empty
        End Try

    End Function

    Public Function CreateTern() As Tern
        ' Configures the editor that the constructor stores in _tempTern; the numeric flag and
        ' command values are passed as they stand.
        Dim tempTern As New Tern

        tempTern.TerSetZoom(100)
        tempTern.TerSetFlags2(True, 512)
        tempTern.ShowStatusBar = True
        tempTern.VertScrollBar = True
        tempTern.HorzScrollBar = True

        tempTern.TabStop = False
        tempTern.Dock = System.Windows.Forms.DockStyle.Fill

        tempTern.TerCommand(744)


        Return tempTern
    End Function

End Class
