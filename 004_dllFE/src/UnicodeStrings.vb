Public Class UnicodeStrings

    ''' <summary>
    ''' Turns typographic characters into plain ones: quotes, dashes, the ellipsis, the euro sign and
    ''' the non-breaking space. Nothing gives "".
    ''' </summary>
    Public Shared Function StrNormalize(text As String) As String
        If text Is Nothing Then Return ""
        Dim plain As New System.Text.StringBuilder(text)
        For Each pair As String() In {({"‘", "'"}), ({"’", "'"}), ({"‚", "'"}), ({"′", "'"}), ({ChrW(&H201C), """"}), ({ChrW(&H201D), """"}), ({"„", """"}),
                                      ({"«", """"}), ({"»", """"}), ({"–", "-"}), ({"—", "-"}), ({"‐", "-"}), ({"…", "..."}), ({"€", "EUR"}), ({ChrW(160), " "})}
            plain.Replace(pair(0), pair(1))
        Next
        Return plain.ToString()
    End Function

End Class
