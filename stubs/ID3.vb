' Stand-in for the maker's tag library Zenvitor.Utils.ID3, which can't be had: only what Converter
' calls, handed on to the NuGet package TagLibSharp.
Namespace Global.Zenvitor.Utils.ID3
    Public Class ID3Tag
        ''' <summary>
        ''' The whole tag (artist, year, track, ...); only the members the program calls are exposed.
        ''' </summary>
        Friend ReadOnly m_tag As New TagLib.Id3v2.Tag

        Public Property Title As String
            Get
                Return m_tag.Title
            End Get
            Set(ByVal value As String)
                m_tag.Title = value
            End Set
        End Property

        Public Property Album As String
            Get
                Return m_tag.Album
            End Get
            Set(ByVal value As String)
                m_tag.Album = value
            End Set
        End Property

        Public Property AlbumArtist As String
            Get
                Return m_tag.FirstAlbumArtist
            End Get
            Set(ByVal value As String)
                m_tag.AlbumArtists = {value}
            End Set
        End Property
    End Class

    Public Class Tag
        ''' <summary>
        ''' The file's tags, of any type with AnyTagType, else its ID3v2 tag; Nothing where it has none.
        ''' </summary>
        Public Shared Function GetTag(ByVal File As String, ByVal AnyTagType As Boolean) As ID3Tag
            Using f As TagLib.File = TagLib.File.Create(File)
                Dim source As TagLib.Tag = If(AnyTagType, f.Tag, f.GetTag(TagLib.TagTypes.Id3v2))
                If source Is Nothing OrElse source.IsEmpty Then Return Nothing
                Dim result As New ID3Tag
                source.CopyTo(result.m_tag, True)
                Return result
            End Using
        End Function

        Public Shared Sub SaveTag(ByVal File As String, ByVal Tag As ID3Tag)
            Using f As TagLib.File = TagLib.File.Create(File)
                Tag.m_tag.CopyTo(f.Tag, True)
                f.Save()
            End Using
        End Sub
    End Class
End Namespace
