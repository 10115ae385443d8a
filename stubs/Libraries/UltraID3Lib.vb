' Replacement for HundredMilesSoftware.UltraID3Lib, an ID3 tag library that no registry serves.
' Only the members that MelraRo calls are here; the tag work itself is handed on to TagLibSharp.

Imports System.Drawing
Imports System.IO

Namespace HundredMilesSoftware.UltraID3Lib

    Public Enum PictureTypes
        Other = 0
    End Enum

    ''' <summary>
    ''' Values are those of TagLib.StringType.
    ''' </summary>
    Public Enum TextEncodingTypes
        UTF16 = 1
    End Enum

    Public Class UltraID3
        Private fileName As String

        Public ReadOnly Property ID3v23Tag As New ID3v23Tag

        ''' <summary>
        ''' Takes the artist, title, album and comment of the file's ID3v2 tag, and starts a new
        ''' list of frames to add.
        ''' </summary>
        Public Sub Read(ByVal path As String)
            fileName = path
            Using file As TagLib.File = TagLib.File.Create(path)
                Dim tag As TagLib.Tag = file.GetTag(TagLib.TagTypes.Id3v2, True)
                ID3v23Tag.Artist = If(tag.FirstPerformer, "")
                ID3v23Tag.Title = If(tag.Title, "")
                ID3v23Tag.Album = If(tag.Album, "")
                ID3v23Tag.Comments = If(tag.Comment, "")
            End Using
            ID3v23Tag.Frames = New ID3FrameCollection
        End Sub

        ''' <summary>
        ''' Saves an ID3v2.3 tag with the fields and the added pictures, when WriteFlag is set.
        ''' Pictures already in the file stay.
        ''' </summary>
        Public Sub Write()
            If Not ID3v23Tag.WriteFlag Then Return
            Using file As TagLib.File = TagLib.File.Create(fileName)
                Dim tag As TagLib.Id3v2.Tag = file.GetTag(TagLib.TagTypes.Id3v2, True)
                tag.Version = 3
                tag.Performers = New String() {ID3v23Tag.Artist}
                tag.Title = ID3v23Tag.Title
                tag.Album = ID3v23Tag.Album
                tag.Comment = ID3v23Tag.Comments
                Dim encoding As TagLib.StringType = ID3v23Tag.Frames.TextEncoding
                For Each picture As ID3PictureFrame In ID3v23Tag.Frames.Pictures
                    tag.AddFrame(New TagLib.Id3v2.AttachmentFrame(picture.Picture) With {.TextEncoding = picture.TextEncoding})
                Next
                For Each frame As TagLib.Id3v2.TextInformationFrame In tag.GetFrames(Of TagLib.Id3v2.TextInformationFrame)()
                    frame.TextEncoding = encoding
                Next
                For Each frame As TagLib.Id3v2.CommentsFrame In tag.GetFrames(Of TagLib.Id3v2.CommentsFrame)()
                    frame.TextEncoding = encoding
                Next
                file.Save()
            End Using
        End Sub
    End Class

    Public Class ID3v23Tag
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property Album As String = ""
        Public Property Comments As String = ""
        Public Property WriteFlag As Boolean
        Public Property Frames As New ID3FrameCollection
    End Class

    ''' <summary>
    ''' The frames to add at the next Write, and the text encoding that Write gives the tag.
    ''' </summary>
    Public Class ID3FrameCollection
        Friend ReadOnly Pictures As New List(Of ID3PictureFrame)
        Friend TextEncoding As TagLib.StringType = TagLib.StringType.Latin1

        Public Sub SetTextEncoding(ByVal encoding As TextEncodingTypes)
            TextEncoding = CType(encoding, TagLib.StringType)
        End Sub

        Public Sub Add(ByVal frame As ID3PictureFrame)
            Pictures.Add(frame)
        End Sub
    End Class

    Public Class ID3PictureFrame
        Friend ReadOnly Picture As TagLib.Picture
        Friend ReadOnly TextEncoding As TagLib.StringType

        ''' <summary>
        ''' Keeps the image as JPEG data, so the caller may dispose the bitmap before Write.
        ''' </summary>
        Public Sub New(ByVal image As Bitmap, ByVal type As PictureTypes, ByVal description As String, ByVal encoding As TextEncodingTypes)
            TextEncoding = CType(encoding, TagLib.StringType)
            Using stream As New MemoryStream
                image.Save(stream, Imaging.ImageFormat.Jpeg)
                Picture = New TagLib.Picture(New TagLib.ByteVector(stream.ToArray())) With {
                    .Type = CType(type, TagLib.PictureType),
                    .Description = description,
                    .MimeType = "image/jpeg"}
            End Using
        End Sub
    End Class

End Namespace
