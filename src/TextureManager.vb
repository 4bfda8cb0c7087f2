''' <summary>
''' Caches Direct3D textures in a growing array and hands back each texture's array index as its
''' handle. Both file loaders first search the cache by path and return the existing index when they
''' find it. Each path is therefore loaded once, whichever loader or options asked for it, and only
''' a miss grows the array and loads the file. The overload taking a ready texture always appends.
''' The getters accept only indices from 0 to nTextures.
''' </summary>
Public Class TextureManager


    Private Structure Texture_Structure
        Public Texture As Microsoft.DirectX.Direct3D.Texture
        Public Path As String
    End Structure


    ''' <summary>
    ''' This is the highest index in use, and -1 while the cache is empty. A For 0 To -1 lookup loop
    ''' then runs zero times, so Textures is never read before its first ReDim.
    ''' </summary>
    Private nTextures As Integer = -1
    Private Textures() As Texture_Structure

    Public Function AddTextureEx(ByRef D3DDevice As Microsoft.DirectX.Direct3D.Device, ByVal tPath As String, _
                                 ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal ColorKey As Integer) As Integer

        Try
            ' A cached path returns the earlier index even when tWidth, tHeight or ColorKey differ
            ' from those of the first load.
            For i As Integer = 0 To nTextures
                If Textures(i).Path = tPath Then Return i
            Next


            nTextures += 1
            ' ReDim Preserve copies the whole array into one that is a single slot larger for each
            ' new texture.
            ReDim Preserve Textures(nTextures)

            Textures(nTextures).Path = tPath


            ' Point filtering resizes without blending neighbouring pixels, and pixels matching
            ' ColorKey become transparent. Format.Unknown takes the pixel format from the file.
            Textures(nTextures).Texture = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(D3DDevice, tPath, tWidth, tHeight, _
                        -1, _
                                  Microsoft.DirectX.Direct3D.Usage.None, Microsoft.DirectX.Direct3D.Format.Unknown, _
                                  Microsoft.DirectX.Direct3D.Pool.Default, Microsoft.DirectX.Direct3D.Filter.Point, _
                                  Microsoft.DirectX.Direct3D.Filter.Point, ColorKey)

            Return nTextures

        Catch ex As Exception
            Console.WriteLine(String.Format("TextureManager.AddTexture : Error Loading file {0}", tPath))
            ' The slot of the failed file is given back, so the path is not cached without a texture.
            nTextures -= 1
            Throw ex
        End Try

    End Function

    Public Function AddTexture(ByRef D3DDevice As Microsoft.DirectX.Direct3D.Device, ByVal tPath As String) As Integer

        Try
            For i As Integer = 0 To nTextures
                If Textures(i).Path = tPath Then Return i
            Next


            nTextures += 1
            ReDim Preserve Textures(nTextures)

            Textures(nTextures).Path = tPath
            Textures(nTextures).Texture = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(D3DDevice, tPath)
            Return nTextures

        Catch ex As Exception
            Console.WriteLine(String.Format("TextureManager.AddTexture : Error Loading file {0} : error : {1}", tPath, ex))
            nTextures -= 1
            ' The caller gets a new Exception whose message carries the original error text, not
            ' the original exception object.
            Throw New Exception(String.Format("TextureManager.AddTexture : Error Loading file {0} : error : {1}", tPath, ex))
        End Try

    End Function

    ''' <summary>
    ''' Skips the path lookup and always appends, so the same Texture passed twice gets two indices.
    ''' </summary>
    Public Function AddTexture(ByVal tex As Microsoft.DirectX.Direct3D.Texture) As Integer

        Try


            nTextures += 1
            ReDim Preserve Textures(nTextures)
            Textures(nTextures).Path = ""
            Textures(nTextures).Texture = tex
            Return nTextures


        Catch ex As Exception
            Console.WriteLine(String.Format("TextureManager.AddTexture : Error : {0}", ex))
            Throw New Exception(String.Format("TextureManager.AddTexture : Error Loading file : error : {0}", ex))
        End Try

    End Function

    Public Function GetTexture(ByVal tIndex As Integer) As Microsoft.DirectX.Direct3D.Texture
        ' Valid handles run from 0 to nTextures; anything else is logged and raises
        ' IndexOutOfRangeException.
        If tIndex > -1 And tIndex <= nTextures Then
            Return Textures(tIndex).Texture
        Else
            Console.WriteLine(String.Format("TextureManager.GetTexture({0}) : Index Out of Bounds", tIndex))
            Throw New IndexOutOfRangeException
        End If
    End Function

    Public Function GetTexturePath(ByVal tIndex As Integer) As String
        If tIndex > -1 And tIndex <= nTextures Then
            Return Textures(tIndex).Path
        Else
            Console.WriteLine(String.Format("TextureManager.GetTexturePath({0}) : Index Out of Bounds", tIndex))
            Throw New IndexOutOfRangeException
        End If
    End Function

    ''' <summary>
    ''' The size comes back through tWidth and tHeight from mip level 0, the full-size image. An
    ''' out-of-range index leaves both untouched and throws nothing, unlike GetTexture.
    ''' </summary>
    Public Function GetDimensions(ByVal tIndex As Integer, ByRef tWidth As Integer, ByRef tHeight As Integer) As Single
        If tIndex > -1 And tIndex <= nTextures Then
            ' The level description gives the size without a lock, which default-pool textures refuse.
            tWidth = Textures(tIndex).Texture.GetLevelDescription(0).Width
            tHeight = Textures(tIndex).Texture.GetLevelDescription(0).Height
        End If
    End Function

End Class
