' Loads texture dictionaries and textures through native game calls and records each positive
' handle so Release can free them later. Release frees textures before dictionaries, then empties
' both lists. A failed LoadDictionary also calls Release, which drops everything loaded so far.
Imports System.Collections.ObjectModel

Public Class Textures
    Public Property LoadedDictionaries As New Collection(Of Integer)
    Public Property LoadedTextures As New Collection(Of Integer)
    Public Function LoadDictionary(TextureDictionaryName As String) As Integer
        Dim DictionaryID As Integer = 0
        DictionaryID = Native.Function.Call(Of Integer)("LOAD_TXD", TextureDictionaryName)
        If DictionaryID > 0 Then
            LoadedDictionaries.Add(DictionaryID)
            Return DictionaryID
        End If
        ' A handle of 0 or less releases every texture and dictionary tracked so far; Return
        ' Nothing gives 0 as an Integer.
        Release()
        Return Nothing
    End Function
    Public Function LoadTexture(DictionaryID As Integer, TextureName As String) As Integer
        Dim TextureID As Integer = 0
        Dim ID As Integer
        Try
            ID = Native.Function.Call(Of Integer)("GET_TEXTURE", DictionaryID, TextureName)
        Catch ex As Exception
            ' A throwing native call returns -1, which callers can tell apart from 0 for not
            ' found.
            Return -1
        End Try
        If ID = 0 Then
            Return Nothing
        ElseIf ID > 0
            LoadedTextures.Add(ID)
            Return ID
        Else
            ' A negative handle is not tracked and comes back as 0, the same as not found.
            Return TextureID
        End If
    End Function
    Public Function LoadStreamedTXD(TXDName As String) As Boolean
        Dim HasBeenLoaded As Boolean = False
        Native.Function.Call("REQUEST_STREAMED_TXD", TXDName)

        ' The check runs once right after the request, so False may only mean the load is still
        ' pending.
        If Native.Function.Call(Of Boolean)("HAS_STREAMED_TXD_LOADED", TXDName) Then
            HasBeenLoaded = True
        End If

        Return HasBeenLoaded
    End Function
    Public Sub Release()
        For Each Texture As Integer In LoadedTextures
            If Texture > 0 Then
                Native.Function.Call("RELEASE_TEXTURE", Texture)
            End If
        Next
        For Each TXD As Integer In LoadedDictionaries
            If TXD > 0 Then
                Native.Function.Call("REMOVE_TXD", TXD)
            End If
        Next
        ' Clearing after the loops stops a second Release from freeing the same handles again.
        LoadedDictionaries.Clear()
        LoadedTextures.Clear()
    End Sub

End Class
