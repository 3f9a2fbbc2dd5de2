' Parses an XML file into module-wide collections in document order. The text of each
' VideoFileName field goes into XML_String, and the numeric first attribute of other fields goes
' into XML_Single.
Imports System.XML
Imports System.Collections.ObjectModel
Module XML
    Public XML_Single As New Collection(Of Single)
    Public XML_String As New Collection(Of String)
    Public XML_Titles As New Collection(Of String)

    Public Sub ReadFile(FileName As String)
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, external resources referenced by the document are not fetched.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(FileName)
        Dim videoNodes As XmlNodeList
        ' Earlier results are discarded, so the collections hold only the last file read.
        XML_Single.Clear()
        XML_String.Clear()
        videoNodes = xmlDoc.GetElementsByTagName("Videos")
        For Each VideoList As XmlNode In videoNodes
            For Each Video As XmlNode In VideoList.ChildNodes
                For Each Field As XmlNode In Video.ChildNodes
                    ' For example, <VideoFileName>intro.bik</VideoFileName> has one child text
                    ' node and adds "intro.bik", while <Volume value="0.5"/> has none and adds
                    ' 0.5.
                    If Field.ChildNodes.Count = 1 Then
                        If Field.Name = "VideoFileName" Then
                            XML_String.Add(Field.FirstChild.Value)
                        End If
                    Else
                        ' Otherwise the first attribute, if any, is kept if numeric.
                        If Field.Attributes IsNot Nothing AndAlso Field.Attributes.Count > 0 AndAlso IsNumeric(Field.Attributes(0).Value) Then
                            XML_Single.Add(CType(Field.Attributes(0).Value, Single))
                        End If
                    End If
                Next
            Next
        Next
    End Sub

End Module
