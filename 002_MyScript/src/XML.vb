Imports System.Xml
Imports System.IO

Module XML

    Public MovieDurations As New Collections.ObjectModel.Collection(Of Single)
    Public MovieFileNames As New Collections.ObjectModel.Collection(Of String)
    ''' <summary>
    ''' A missing file leaves both lists as they were. They are cleared only after the document has
    ''' loaded.
    ''' </summary>
    Sub ReadFile(FileName As String)
        If Not File.Exists(FileName) Then
            Exit Sub
        End If

        Dim doc As XmlDocument = New System.Xml.XmlDocument
        doc.Load(FileName)

        MovieDurations.Clear()
        MovieFileNames.Clear()

        Dim Videos As XmlNodeList = doc.GetElementsByTagName("Videos")

        For Each item As XmlNode In Videos
            Dim ChildNodes As XmlNodeList = item.ChildNodes
            Dim first As Boolean = True
            For Each item2 As XmlNode In ChildNodes
                If first Then
                    first = False
                Else
                End If
                ' A node with exactly one child named VideoFileName adds a name. Any other node
                ' with attributes adds its first numeric attribute as a duration. The two lists fill
                ' independently.
                For Each item3 As XmlNode In item2.ChildNodes
                    If item3.ChildNodes.Count = 1 Then
                        If item3.Name = "VideoFileName" Then MovieFileNames.Add(item3.FirstChild.Value)
                    Else
                        If item3.Attributes IsNot Nothing AndAlso item3.Attributes.Count > 0 AndAlso IsNumeric(item3.Attributes(0).Value) Then MovieDurations.Add(Single.Parse(item3.Attributes(0).Value))
                    End If
                Next

            Next
        Next

    End Sub

End Module
