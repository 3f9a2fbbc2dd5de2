''' <summary>
''' Keeps the IDs of game texture dictionaries and textures loaded through native calls so that
''' Release can free them together. LoadDictionary and LoadTexture record only positive IDs. A
''' failed dictionary load calls Release, which frees every texture and dictionary tracked so far.
''' LoadStreamedTXD is separate and is not tracked.
''' </summary>
Public Class Textures
    Public Property LoadedDictionaries As New Collections.ObjectModel.Collection(Of Integer)
    Public Property LoadedTextures As New Collections.ObjectModel.Collection(Of Integer)

    ''' <summary>
    ''' Returns 0 on failure. A failure also releases everything loaded earlier, so IDs the caller
    ''' already holds stop being valid.
    ''' </summary>
    Public Function LoadDictionary(TextureDictionaryName As String) As Integer

        Dim TextureDictionaryID As Integer = 0

        Dim Dictionary As Integer = GTA.Native.Function.Call(Of Integer)("LOAD_TXD", TextureDictionaryName)

        If Dictionary > 0 Then
            LoadedDictionaries.Add(Dictionary)
            TextureDictionaryID = Dictionary
        Else
            Release()
        End If

        Return TextureDictionaryID

    End Function

    ''' <summary>
    ''' Returns -1 if the native call throws and 0 if it returns 0. A negative native result, such
    ''' as -5, reaches the empty Else and also returns 0 without being tracked. Only a positive
    ''' result is recorded and returned.
    ''' </summary>
    Public Function LoadTexture(DictionaryID As Integer, TextureName As String) As Integer

        Dim TextureID As Integer = 0

        Dim Texture As Integer

        Try
            Texture = GTA.Native.Function.Call(Of Integer)("GET_TEXTURE", DictionaryID, TextureName)
        Catch ex As Exception
            debugThis("~r~TEXTURE CANNOT BE LOADED!")
            Return -1
        End Try

        If Texture = 0 Then
            Return 0
        ElseIf Texture > 0 Then
            LoadedTextures.Add(Texture)
            TextureID = Texture
        Else

        End If

        Return TextureID

    End Function

    ''' <summary>
    ''' The load state is checked right after the request, without waiting. A False result therefore
    ''' says only that loading had not finished by then, and callers can ask again on a later tick.
    ''' </summary>
    Public Function LoadStreamedTXD(TXDName As String) As Boolean
        Dim HasBeenLoaded As Boolean = False
        GTA.Native.Function.Call("REQUEST_STREAMED_TXD", TXDName)

        If GTA.Native.Function.Call(Of Boolean)("HAS_STREAMED_TXD_LOADED", TXDName) Then
            HasBeenLoaded = True
        End If

        Return HasBeenLoaded
    End Function


    ''' <summary>
    ''' Textures are released before their dictionaries. Both lists are cleared after the loops,
    ''' since changing a collection during For Each would throw.
    ''' </summary>
    Public Sub Release()

        For Each i In LoadedTextures
            If i > 0 Then
                GTA.Native.Function.Call("RELEASE_TEXTURE", i)
            End If
        Next

        For Each i In LoadedDictionaries
            If i > 0 Then
                GTA.Native.Function.Call("REMOVE_TXD", i)
            End If
        Next

        LoadedDictionaries.Clear()
        LoadedTextures.Clear()

    End Sub

End Class
