'雛形 (hinagata フォルダのテンプレート、Shift_JIS)
'  テキスト : Matching_c.txt, Matching_parts.txt, Matching_ph.txt, Matching_parts_ph.txt
'  HTML     : Matching_c.htm, Matching_parts.htm (無い場合は空文字でテキストのみ送信)
Public Class clsHinagata

    ''' <summary>
    ''' Holds one body per template name, each starting as an empty string. An empty string is what
    ''' a missing file leaves behind.
    ''' </summary>
    Public Class Templates
        Public Matching_c As String = ""
        Public Matching_parts As String = ""
        Public Matching_ph As String = ""
        Public Matching_parts_ph As String = ""
    End Class

    ''' <summary>
    ''' Auto-property initializers run before the constructor body, so both instances already exist
    ''' when New fills their fields.
    ''' </summary>
    Public ReadOnly Property TextTemplates As New Templates
    Public ReadOnly Property HtmlTemplates As New Templates

    Public Sub New()
        TextTemplates.Matching_c = ReadHinagata("Matching_c.txt")
        TextTemplates.Matching_parts = ReadHinagata("Matching_parts.txt")
        TextTemplates.Matching_ph = ReadHinagata("Matching_ph.txt")
        TextTemplates.Matching_parts_ph = ReadHinagata("Matching_parts_ph.txt")
        ' Only two HTML templates are read. HtmlTemplates.Matching_ph and Matching_parts_ph keep
        ' their empty defaults.
        HtmlTemplates.Matching_c = ReadHinagata("Matching_c.htm")
        HtmlTemplates.Matching_parts = ReadHinagata("Matching_parts.htm")
    End Sub

    Private Function ReadHinagata(ByVal FileName As String) As String
        Dim strPath As String = Application.StartupPath & "\hinagata\" & FileName
        ' A missing file gives an empty string instead of an exception, so the constructor always
        ' completes for absent templates.
        If Not File.Exists(strPath) Then Return ""
        ' Files are decoded as Shift_JIS. The whole file is read at once and kept in memory for
        ' the life of the object.
        Return File.ReadAllText(strPath, System.Text.Encoding.GetEncoding("shift_jis"))
    End Function

End Class
