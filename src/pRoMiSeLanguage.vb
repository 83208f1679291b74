' pRoMiSeLanguage: the report texts of each page, read from the language data in LangPath.
Namespace Global.pRoMiSeLanguage

    Public Class pRoMiSeLanguage
        ' The texts of one page: row N is text N, with one column per language (lang1, lang2, ...).
        ' The data is the tab-separated file <PageID>.tsv, headed "Row", "lang1", "lang2", ...
        Public Shared Function LangInfo(ByVal PageID As Integer, ByVal LangType As Integer, ByVal LangID As Integer, ByVal LangPath As String) As DataTable
            Dim lines() As String = IO.File.ReadAllLines(IO.Path.Combine(LangPath, PageID & ".tsv"))
            Dim dt As New DataTable
            Dim header() As String = lines(0).Split(vbTab)
            For c As Integer = 1 To header.Length - 1
                dt.Columns.Add(header(c), GetType(String))
            Next
            For i As Integer = 1 To lines.Length - 1
                Dim cells() As String = lines(i).Split(vbTab)
                Dim rowNo As Integer = CInt(cells(0))
                Do While dt.Rows.Count <= rowNo
                    dt.Rows.Add(dt.NewRow())
                Loop
                For c As Integer = 1 To Math.Min(cells.Length, header.Length) - 1
                    dt.Rows(rowNo)(c - 1) = cells(c)
                Next
            Next
            Return dt
        End Function
    End Class

End Namespace
