Imports System.XML
Imports System.Collections.ObjectModel
Module XML
    Public XML_Single As New Collection(Of Single)
    Public XML_String As New Collection(Of String)
    Public XML_Titles As New Collection(Of String)

    Public Sub ReadFile(FileName As String)
        Dim xmlDoc As New XmlDocument()
        ' No resolver, so external DTDs and entities are never fetched.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(FileName)
        Dim videoNodes As XmlNodeList
        ' Each read replaces earlier file names and numbers.
        XML_Single.Clear()
        XML_String.Clear()
        videoNodes = xmlDoc.GetElementsByTagName("Videos")
        For Each I As XmlNode In videoNodes
            Dim element As XmlNodeList = I.ChildNodes
            Dim Title As Boolean = True
            For Each xn As XmlNode In element
                If Title = True Then
                    Title = False
                End If
                For Each xnn As XmlNode In xn.ChildNodes
                    ' Elements with a single child count as text; only VideoFileName text is kept.
                    If xnn.ChildNodes.Count = 1 Then
                        If xnn.Name = "VideoFileName" Then
                            XML_String.Add(xnn.FirstChild.Value)
                        End If
                    Else
                        ' Otherwise the first attribute, if any, is kept if numeric.
                        If xnn.Attributes IsNot Nothing AndAlso xnn.Attributes.Count > 0 AndAlso IsNumeric(xnn.Attributes(0).Value) Then
                            XML_Single.Add(CType(xnn.Attributes(0).Value, Single))
                        End If
                    End If
                Next
            Next
        Next
    End Sub

End Module
