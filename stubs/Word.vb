' Stand-in for Microsoft Word and its interop assemblies: Microsoft.Office.Interop.Word, the enum of
' Microsoft.Office.Core that it uses, and the Word 9 interop Old.Word9.Interop. Word is a host program
' and there is no COM here, so no Word runs: the documents are the real .docx files, opened, searched,
' edited and saved through DocumentFormat.OpenXml. Only the members that Translation.vb calls are here;
' the Word 9 document shares the current one's logic.
Namespace Microsoft.Office.Core

    Public Enum MsoFileValidationMode
        msoFileValidationDefault = 0
        msoFileValidationSkip = 1
    End Enum

End Namespace

Namespace Microsoft.Office.Interop.Word

    Public Enum WdReplace
        wdReplaceNone = 0
        wdReplaceOne = 1
        wdReplaceAll = 2
    End Enum

    Public Enum WdFindWrap
        wdFindStop = 0
        wdFindContinue = 1
        wdFindAsk = 2
    End Enum

    Public Class Application
        Public Property FileValidation As Microsoft.Office.Core.MsoFileValidationMode
        Public ReadOnly Property Documents As New Documents

        ''' <summary>No Word process runs, so there is nothing to end.</summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Public Function Open(FileName As Object) As Document
            Return New Document(FileName)
        End Function
    End Class

    ''' <summary>An open .docx file; Content is its main text, as in Word.</summary>
    Public Class Document
        Private ReadOnly _package As Packaging.WordprocessingDocument

        Public Sub New(FileName As Object)
            _package = Packaging.WordprocessingDocument.Open(CStr(FileName), True, New Packaging.OpenSettings With {.AutoSave = False})
        End Sub

        Public ReadOnly Property Content As Range
            Get
                Return New Range(_package.MainDocumentPart.Document.Body)
            End Get
        End Property

        Public Sub Save()
            _package.Save()
        End Sub

        Public Sub Close()
            _package.Dispose()
        End Sub
    End Class

    Public Class Range
        Public ReadOnly Property Find As Find

        Friend Sub New(body As OpenXmlElement)
            Find = New Find(body)
        End Sub
    End Class

    Public Class Find
        Private ReadOnly _body As OpenXmlElement

        Friend Sub New(body As OpenXmlElement)
            _body = body
        End Sub

        ''' <summary>
        ''' Returns whether FindText occurs in a paragraph's text, across runs; with Replace =
        ''' wdReplaceAll, replaces every occurrence with ReplaceWith. The whole text is searched
        ''' whatever Forward and Wrap say.
        ''' </summary>
        Public Function Execute(Optional FindText As Object = Nothing, Optional MatchCase As Object = False,
                                Optional MatchWholeWord As Object = Nothing, Optional MatchWildcards As Object = Nothing,
                                Optional MatchSoundsLike As Object = Nothing, Optional MatchAllWordForms As Object = Nothing,
                                Optional Forward As Object = Nothing, Optional Wrap As Object = Nothing,
                                Optional Format As Object = Nothing, Optional ReplaceWith As Object = "",
                                Optional Replace As Object = WdReplace.wdReplaceNone) As Boolean
            Dim what As String = CStr(FindText)
            Dim replacement As String = CStr(ReplaceWith)
            Dim comparison = If(CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim found As Boolean = False

            For Each paragraph In _body.Descendants(Of Wordprocessing.Paragraph)()
                Dim texts = paragraph.Descendants(Of Wordprocessing.Text)().ToList()
                Dim joined = String.Concat(texts.Select(Function(t) t.Text))
                Dim pos = joined.IndexOf(what, comparison)
                While pos >= 0
                    If CInt(Replace) <> WdReplace.wdReplaceAll Then Return True
                    found = True
                    ReplaceAt(texts, pos, what.Length, replacement)
                    joined = joined.Remove(pos, what.Length).Insert(pos, replacement)
                    pos = joined.IndexOf(what, pos + replacement.Length, comparison)
                End While
            Next
            Return found
        End Function

        ''' <summary>Cuts length characters at pos of the runs' joined text; the first run cut gets the replacement.</summary>
        Private Shared Sub ReplaceAt(texts As List(Of Wordprocessing.Text), pos As Integer, length As Integer, replacement As String)
            Dim start = 0
            For Each t In texts
                Dim s = t.Text
                Dim cutFrom = Math.Max(pos - start, 0), cutTo = Math.Min(pos + length - start, s.Length)
                If cutFrom < cutTo Then
                    t.Text = s.Substring(0, cutFrom) & If(pos >= start, replacement, "") & s.Substring(cutTo)
                    t.Space = SpaceProcessingModeValues.Preserve
                End If
                start += s.Length
            Next
        End Sub
    End Class

End Namespace

Namespace Old.Word9.Interop

    Public Enum WdReplace
        wdReplaceNone = 0
        wdReplaceOne = 1
        wdReplaceAll = 2
    End Enum

    Public Enum WdFindWrap
        wdFindStop = 0
        wdFindContinue = 1
        wdFindAsk = 2
    End Enum

    Public Class Application
        Public ReadOnly Property Documents As New Documents

        ''' <summary>No Word process runs, so there is nothing to end.</summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Public Function Open(FileName As Object) As Document
            Return New Document(FileName)
        End Function
    End Class

    Public Class Document
        Inherits Microsoft.Office.Interop.Word.Document

        Public Sub New(FileName As Object)
            MyBase.New(FileName)
        End Sub
    End Class

End Namespace
