' Stand-in for the TE Edit Control's Tern (SubSystems.TE), a commercial RTF editor control that no
' registry serves. Mono's RichTextBox does the real loading, searching, editing and RTF writing; only
' the members that Translation.vb calls are here.
Namespace SubSystems.TE

    Public Class Tern
        Inherits RichTextBox

        ''' <summary>Output format of Data and SaveTerFile: 2 is RTF, 0 plain text.</summary>
        Private _outputFormat As Integer

        ''' <summary>Status bar setting; RichTextBox has no status bar.</summary>
        Public Property ShowStatusBar As Boolean

        ''' <summary>Loads RTF or plain text, replacing the document; reads it in the output format.</summary>
        Public Property Data As String
            Get
                Return If(_outputFormat = 2, Rtf, Text)
            End Get
            Set(value As String)
                If value.StartsWith("{\rtf") Then Rtf = value Else Text = value
            End Set
        End Property

        Public Sub TerSetOutputFormat(format As Integer)
            _outputFormat = format
        End Sub

        ''' <summary>
        ''' With a search string, returns the first match at or after start (case-sensitive, forward),
        ''' or -1. With an empty search, replaces the characters from start to finish inclusive.
        ''' </summary>
        Public Function TerSearchReplace2(search As String, replace As String, options As Integer, start As Integer, finish As Integer) As Integer
            If search <> "" Then
                If start > TextLength Then Return -1
                Return Find(search, start, RichTextBoxFinds.MatchCase)
            End If
            [Select](start, finish - start + 1)
            SelectedText = replace
            Return start
        End Function

        Public Function ReadTerFile(path As String) As Boolean
            Try
                Data = File.ReadAllText(path)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function SaveTerFile(path As String) As Boolean
            File.WriteAllText(path, Data)
            Return True
        End Function

        Public Sub TerSetZoom(percent As Integer)
            ZoomFactor = percent / 100.0F
        End Sub

        ''' <summary>Editor display flags; RichTextBox has no like of them.</summary>
        Public Sub TerSetFlags2(turnOn As Boolean, flags As Integer)
        End Sub

        ''' <summary>Editor commands such as view modes; RichTextBox has no like of them.</summary>
        Public Sub TerCommand(command As Integer)
        End Sub

        Public Property VertScrollBar As Boolean
            Get
                Return (ScrollBars And RichTextBoxScrollBars.Vertical) <> 0
            End Get
            Set(value As Boolean)
                ScrollBars = If(value, ScrollBars Or RichTextBoxScrollBars.Vertical, ScrollBars And Not RichTextBoxScrollBars.Vertical)
            End Set
        End Property

        Public Property HorzScrollBar As Boolean
            Get
                Return (ScrollBars And RichTextBoxScrollBars.Horizontal) <> 0
            End Get
            Set(value As Boolean)
                ScrollBars = If(value, ScrollBars Or RichTextBoxScrollBars.Horizontal, ScrollBars And Not RichTextBoxScrollBars.Horizontal)
            End Set
        End Property

    End Class

End Namespace
