' Parses a single trimmed XML fragment and returns either an attribute of its first node or that
' node's inner XML.
Imports System.IO
Imports System.Xml

Module XmlTools
    Public Function GetXmlAttrib(ByVal strRow As String, ByVal strParam As String) As String
        Dim sR As StringReader
        Dim rd As XmlReader


        ' Trimming makes the first Read land on the element, not on leading whitespace.
        sR = New StringReader(strRow.Trim())
        rd = XmlReader.Create(sR)
        rd.Read()
        Return rd.GetAttribute(strParam)
    End Function

    Public Function GetXmlElem(ByVal strRow As String) As String
        Dim sR As StringReader
        Dim rd As XmlReader


        sR = New StringReader(strRow.Trim())
        rd = XmlReader.Create(sR)
        rd.Read()
        Return rd.ReadInnerXml
    End Function

End Module
