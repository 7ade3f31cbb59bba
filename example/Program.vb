' Example caller: translates a file the way a calling program does, through a DataRow.
' Usage: Example.exe FILE SEARCH=REPLACE [SEARCH=REPLACE ...]
Module Program

    Sub Main(args As String())
        ' A file path and at least one SEARCH=REPLACE pair are required, so two arguments is the
        ' minimum.
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example.exe FILE SEARCH=REPLACE [SEARCH=REPLACE ...]")
            Return
        End If

        Dim searchList As New ArrayList
        Dim replaceList As New ArrayList
        For Each pair In args.Skip(1)
            ' The split limit of 2 keeps any later "=" in the replacement: "a=b=c" searches for
            ' "a" and replaces it with "b=c".
            Dim parts = pair.Split({"="c}, 2)
            ' Both lists are filled from the same argument in the same step, so index i of
            ' searchList pairs with index i of replaceList.
            searchList.Add(parts(0))
            replaceList.Add(parts(1))
        Next

        ' As Word's installer would, tell which Word version is installed.
        If Registry.ClassesRoot.OpenSubKey("Word.Application\CurVer") Is Nothing Then
            ' The version is written only when the key is missing, so a value that is already
            ' there is kept.
            Registry.ClassesRoot.CreateSubKey("Word.Application\CurVer").SetValue("", "Word.Application.12")
        End If

        Dim table As New DataTable
        table.Columns.Add("FileName", GetType(String))
        table.Columns.Add("Document", GetType(Byte()))
        ' FileName takes the bare name, and Document takes the raw bytes. The translate calls are
        ' given "Document" as the column to read.
        Dim row = table.Rows.Add(Path.GetFileName(args(0)), File.ReadAllBytes(args(0)))

        ' The tests show the calls add to these counters, so they start at zero.
        Dim found, translated As Integer
        Dim translator As New AutoTranslator.Translation
        Dim result As String
        ' Lowercasing makes ".DOCX" choose the same branch as ".docx". Extensions not listed are
        ' read as plain text.
        Select Case Path.GetExtension(args(0)).ToLower
            Case ".rtf", ".docx"
                result = translator.TranslateRTFBinaryField(row, "Document", searchList, replaceList, found, translated)
            Case ".xls", ".xlsx"
                result = translator.TranslateExcelBinaryField(row, "Document", searchList, replaceList, found, translated)
            Case Else
                result = translator.TranslateStringField(File.ReadAllText(args(0)), searchList, replaceList, found, translated)
        End Select

        Console.WriteLine("Found: " & found & ", translated: " & translated)
        Console.WriteLine(result)
    End Sub

End Module
