' Shared helpers for assembling XML text, plus public module-level fields that any code in the
' project can reach. FormatXml escapes free text for element content, and DajMimeType returns a
' ready-made mimeCode="…" attribute fragment. DajFileBase64 turns a file's bytes into Base64 text
' for embedding. DajAdresaSubstring splits a space-separated string into everything before its
' last word and that last word. None of these functions touch the module fields or each other, so
' they can be called in any order.
Option Strict Off
Imports Baza
Imports System.IO

Module Module1

    ''' <summary>
    ''' These public fields are module-wide shared state. None of the functions in this module read
    ''' or write them, so they put no state into these helpers.
    ''' </summary>
    Public kOpcijeLokalno As Tipovi.OpcijeLokalno
    Public kOpcijeOperater As Tipovi.OpcijeOperater
    Public kOpcijeTvrtka As Tipovi.OpcijeTvrtka

    Public kPrintanje As Baza.Printanje
    Public kGlavna As Baza.Glavna


    ''' <summary>
    ''' A Nothing argument returns String.Empty instead of throwing. For example, a"b&lt;c comes
    ''' back as a&amp;quot;b&amp;lt;c.
    ''' </summary>
    Public Function FormatXml(tekst As String) As String
        ' these characters are invalid in xml and have to be escaped.
        If IsNothing(tekst) = False Then
            ' & must be replaced first; otherwise the & in entities added by later replacements
            ' would be escaped again, e.g. "<" would become "&amp;lt;".
            FormatXml = tekst.Replace("&", "&amp;") _
                .Replace("<", "&lt;") _
                .Replace(">", "&gt;") _
                .Replace("""", "&quot;")
        Else
            FormatXml = String.Empty
        End If



    End Function
    ''' <summary>
    ''' Splits on single spaces and treats the last token as a separate part. VracamAdresu picks
    ''' which part comes back: True gives everything before the last token, False gives the last
    ''' token itself. A Nothing input throws on Split.
    ''' </summary>
    Public Function DajAdresaSubstring(innString As String, VracamAdresu As Boolean) As String
        Dim _split As String() = innString.Split(" ".ToCharArray())
        Select Case _split.Length
            ' For a non-Nothing string, Split always returns at least one element, so this branch
            ' means the text has no space at all. The whole text counts as the first part and the
            ' last part is empty. For example, "Ilica" gives "Ilica" or "".
            Case Is <= 1
                If VracamAdresu Then
                    Return innString
                Else
                    Return String.Empty
                End If
            Case Else
                If VracamAdresu Then
                    ' Cuts off the last token's length from the end and keeps the separating
                    ' space. For example, "Main Street 12" has 14 characters and a last token "12"
                    ' of 2 characters, so Substring(0, 12) returns "Main Street ". With a trailing
                    ' space the last token is "", so the whole string comes back and the False
                    ' branch returns "".
                    Return innString.Substring(0, innString.Length - _split(_split.Length - 1).Length)
                Else
                    Return _split(_split.Length - 1)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Reads the entire file into memory before encoding it. Any exception, such as a missing file,
    ''' denied access or a bad path, is swallowed and gives String.Empty. An empty file also gives
    ''' String.Empty, so callers cannot tell these cases apart by the result.
    ''' </summary>
    Public Function DajFileBase64(file_name As String) As String

        Dim _content As String = String.Empty
        Try
            Dim _bytes() As Byte = File.ReadAllBytes(file_name)
            _content = Convert.ToBase64String(_bytes)
        Catch ex As Exception

        End Try
        Return _content
    End Function

    ''' <summary>
    ''' Returns an XML attribute fragment with a trailing space, for example
    ''' mimeCode="application/pdf" followed by a space, not a bare MIME type. That lets it be
    ''' spliced directly into an element's start tag.
    ''' </summary>
    Public Function DajMimeType(file_name As String) As String

        Dim _MimeType As String = String.Empty

        Dim _file_info As New FileInfo(file_name)
        ' FileInfo.Extension includes the leading dot, or is empty when there is no extension. The
        ' dot is removed here and added back in the Select, and the value is lower-cased so that
        ' "report.PDF" matches ".pdf".
        Dim _fileExtension As String = _file_info.Extension.Replace(".", "").ToLower()


        Select Case "." & _fileExtension
            Case ".au"
                _MimeType &= "mimeCode=""audio/basic"" "
            Case ".avi"
                _MimeType &= "mimeCode=""video/avi"" "
            Case ".bmp"
                _MimeType &= "mimeCode=""image/bmp"" "
            Case ".bz2"
                _MimeType &= "mimeCode=""application/x-bzip2"" "
            Case ".css"
                _MimeType &= "mimeCode=""text/css"" "
            Case ".dtd"
                _MimeType &= "mimeCode=""application/xml-dtd"" "
            Case ".doc"
                _MimeType &= "mimeCode=""application/msword"" "
            Case ".docx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.wordprocessingml.document"" "
            Case ".dotx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.wordprocessingml.template"" "
            Case ".es"
                _MimeType &= "mimeCode=""application/ecmascript"" "
            Case ".exe"
                _MimeType &= "mimeCode=""application/octet-stream"" "
            Case ".gif"
                _MimeType &= "mimeCode=""image/gif"" "
            Case ".gz"
                _MimeType &= "mimeCode=""application/x-gzip"" "
            Case ".hqx"
                _MimeType &= "mimeCode=""application/mac-binhex40"" "
            Case ".html"
                _MimeType &= "mimeCode=""text/html"" "
            Case ".jar"
                _MimeType &= "mimeCode=""application/java-archive"" "
            Case ".jpg"
                _MimeType &= "mimeCode=""image/jpeg"" "
            Case ".jpeg"
                _MimeType &= "mimeCode=""image/jpeg"" "
            Case ".js"
                _MimeType &= "mimeCode=""application/x-javascript"" "
            Case ".midi"
                _MimeType &= "mimeCode=""audio/x-midi"" "
            Case ".mp3"
                _MimeType &= "mimeCode=""audio/mpeg"" "
            Case ".mpeg"
                _MimeType &= "mimeCode=""video/mpeg"" "
            Case ".ogg"
                _MimeType &= "mimeCode=""application/ogg"" "
            Case ".pdf"
                _MimeType &= "mimeCode=""application/pdf"" "
            Case ".pl"
                _MimeType &= "mimeCode=""application/x-perl"" "
            Case ".png"
                _MimeType &= "mimeCode=""image/png"" "
            Case ".x-png"
                _MimeType &= "mimeCode=""image/png"" "
            Case ".potx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.template"" "
            Case ".ppsx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.slideshow"" "
            Case ".ppt"
                _MimeType &= "mimeCode=""application/vnd.ms-powerpoint"" "
            Case ".pptx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.presentation"" "
            Case ".ps"
                _MimeType &= "mimeCode=""application/postscript"" "
            Case ".qt"
                _MimeType &= "mimeCode=""video/quicktime"" "
            Case ".ra"
                _MimeType &= "mimeCode=""audio/x-pn-realaudio"" "
            Case ".ram"
                _MimeType &= "mimeCode=""audio/x-pn-realaudio"" "
            Case ".rdf"
                _MimeType &= "mimeCode=""application/rdf"" "
            Case ".rtf"
                _MimeType &= "mimeCode=""application/rtf"" "
            Case ".sgml"
                _MimeType &= "mimeCode=""text/sgml"" "
            Case ".sit"
                _MimeType &= "mimeCode=""application/x-stuffit"" "
            Case ".sldx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.slide"" "
            Case ".svg"
                _MimeType &= "mimeCode=""image/svg+xml"" "
            Case ".swf"
                _MimeType &= "mimeCode=""application/x-shockwave-flash"" "
            Case ".tar.gz"
                _MimeType &= "mimeCode=""application/x-tar"" "
            Case ".tgz"
                _MimeType &= "mimeCode=""application/x-tar"" "
            Case ".tiff"
                _MimeType &= "mimeCode=""image/tiff"" "
            Case ".tsv"
                _MimeType &= "mimeCode=""text/tab-separated-values"" "
            Case ".txt"
                _MimeType &= "mimeCode=""text/plain"" "
            Case ".wav"
                _MimeType &= "mimeCode=""audio/wav"" "
            Case ".xlam"
                _MimeType &= "mimeCode=""application/vnd.ms-excel.addin.macroEnabled.12"" "
            Case ".xls"
                _MimeType &= "mimeCode=""application/vnd.ms-excel"" "
            Case ".xlsb"
                _MimeType &= "mimeCode=""application/vnd.ms-excel"" "
            Case ".xlsx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"" "
            Case ".xltx"
                _MimeType &= "mimeCode=""application/vnd.openxmlformats-officedocument.spreadsheetml.template"" "
            Case ".xml"
                _MimeType &= "mimeCode=""application/xml"" "
            Case ".zip"
                _MimeType &= "mimeCode=""application/zip"" "
            ' Unknown extensions, and files without one (which compare as "."), fall back to
            ' application/octet-stream. So the result is never empty for a path FileInfo accepts.
            Case Else
                _MimeType &= "mimeCode=""application/octet-stream"" "
        End Select


        ' Each branch appends exactly once to an empty string, so the result always holds exactly
        ' one mimeCode attribute.
        Return _MimeType

    End Function




End Module
