''' <summary>
''' Trims a URL after its last slash, so "a/b/c.htm" becomes "a/b/".
''' </summary>
Module StringTools

    Public Function StripFileFromUrl(ByVal URL As String) As String
        Dim SplitURL() As String = URL.Split("/"c)
        Return URL.Remove(URL.Length - SplitURL(SplitURL.Count - 1).Length)
    End Function

End Module
