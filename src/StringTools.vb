Module StringTools

    Public Function StripFileFromUrl(ByVal URL As String) As String
        Dim SplitURL() As String = URL.Split("/"c)
        Return URL.Replace(SplitURL(SplitURL.Count - 1), "")
    End Function

End Module
