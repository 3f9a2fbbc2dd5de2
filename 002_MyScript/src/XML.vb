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

        For Each VideoList As XmlNode In Videos
            For Each Video As XmlNode In VideoList.ChildNodes
                ' A node with exactly one child named VideoFileName adds a name. Any other node
                ' with attributes adds its first numeric attribute as a duration. The two lists fill
                ' independently.
                For Each Field As XmlNode In Video.ChildNodes
                    If Field.ChildNodes.Count = 1 Then
                        If Field.Name = "VideoFileName" Then MovieFileNames.Add(Field.FirstChild.Value)
                    Else
                        If Field.Attributes IsNot Nothing AndAlso Field.Attributes.Count > 0 AndAlso IsNumeric(Field.Attributes(0).Value) Then MovieDurations.Add(Single.Parse(Field.Attributes(0).Value))
                    End If
                Next

            Next
        Next

    End Sub

End Module
