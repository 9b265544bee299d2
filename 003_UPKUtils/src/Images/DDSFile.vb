' Loads a DDS file into a texture description that can be checked against a package texture before
' import. FromFile opens the file, and FromStream reads the identifier, the header through
' DDSHeader.Read, then the main image and each smaller level through DDSFileMip.ReadMip.
' StubFromFile reads only the header and keeps a level count with no image data. Width, height and
' pixel format are copied from the header at construction, while DDSPixelFormat and DDSDXT10Header
' read through the stored header. GetImportErrorMessage checks these values against the package
' texture and returns Nothing when import can go ahead.
Imports System.IO
Imports DDSConvert.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images.Converters

Namespace Images
    Public Class DDSFile
        Implements IDDSFile

        ''' <summary>
        ''' Kept so DDSPixelFormat, DDSHeader and DDSDXT10Header can hand out the parsed header
        ''' parts.
        ''' </summary>
        Private _header As DDSHeader
        Private _sizeX As UInteger
        Private _sizeY As UInteger
        Private _pixelFormat As UPK.Utils.Adapters.Objects.Textures.UPixelFormat
        Private _mips As IEnumerable(Of IDDSFileMip)
        Private _mipCount As Integer
        ''' <summary>
        ''' MipCount is the number of levels actually read: the header count, or one when it is 0.
        ''' </summary>
        Private Sub New(header As DDSHeader, mips As IEnumerable(Of IDDSFileMip))
            ' MipCount is fixed here from the given sequence and is not recounted later.
            If mips Is Nothing Then Throw New ArgumentNullException(NameOf(mips))

            _header = header
            _sizeX = header.Width
            _sizeY = header.Height
            _pixelFormat = header.UPixelFormat
            _mips = mips
            _mipCount = mips.Count
        End Sub

        ''' <summary>
        ''' Stub form: Mips is an empty array while MipCount reports the given count, so callers
        ''' must not expect Mips to hold MipCount entries.
        ''' </summary>
        Private Sub New(header As DDSHeader, mipCount As Integer)
            _header = header
            _sizeX = header.Width
            _sizeY = header.Height
            _pixelFormat = header.UPixelFormat
            _mips = New IDDSFileMip() {}
            _mipCount = mipCount
        End Sub

        Public ReadOnly Property SizeX As UInteger Implements ITextureInfo.SizeX
            Get
                Return _sizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInteger Implements ITextureInfo.SizeY
            Get
                Return _sizeY
            End Get
        End Property

        Public ReadOnly Property PixelFormat As UPK.Utils.Adapters.Objects.Textures.UPixelFormat Implements ITextureInfo.PixelFormat
            Get
                Return _pixelFormat
            End Get
        End Property


        Public ReadOnly Property Mips As IEnumerable(Of IDDSFileMip) Implements IDDSFile.Mips
            Get
                Return _mips
            End Get
        End Property

        Public ReadOnly Property MipCount As Integer Implements ITextureInfo.MipCount
            Get
                Return _mipCount
            End Get
        End Property


        Public ReadOnly Property PixelFormatName As String Implements ITextureInfo.PixelFormatName
            Get
                Return _pixelFormat.ToString
            End Get
        End Property

        ''' <summary>
        ''' Always False for a file, and GetImportErrorMessage reads IsUITexture only from the
        ''' package texture.
        ''' </summary>
        Public ReadOnly Property IsUITexture As Boolean Implements ITextureInfo.IsUITexture
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property DDSPixelFormat As DDSPixelFormat Implements IDDSFile.DDSPixelFormat
            Get
                Return _header.PixelFormat
            End Get
        End Property

        Public ReadOnly Property DDSHeader As DDSHeader Implements IDDSFile.DDSHeader
            Get
                Return _header
            End Get
        End Property

        Public ReadOnly Property DDSDXT10Header As DDSDXT10Header Implements IDDSFile.DDSDXT10Header
            Get
                Return _header.DXT10Header
            End Get
        End Property

        ''' <summary>
        ''' Reads only the 4-byte identifier and the header, never the image data, so the result
        ''' carries sizes, format and a level count but no pixels.
        ''' </summary>
        Public Shared Function StubFromFile(fileInfo As System.IO.FileInfo, Optional throwNotSupported As Boolean = True) As IDDSFile
            Dim result As IDDSFile = Nothing
            Using fs As FileStream = New FileStream(fileInfo.FullName, FileMode.Open, FileAccess.Read)
                Using reader As New BinaryReader(fs, UConstants.BinaryReaderEncoding, False)
                    reader.ReadUInt32() 'DDS identifier
                    Dim header As New DDSHeader()
                    header.Read(reader, True)
                    ' MipMapCount includes the main image; 0 means the main image only. This
                    ' matches FromStream, which reads that many levels.
                    Return New DDSFile(header, Math.Max(1UI, header.MipMapCount))
                End Using
            End Using
        End Function


        ''' <summary>
        ''' The reader in FromStream is created with leaveOpen False, so it closes fs, and the outer
        ''' Using then disposes it again, which FileStream allows.
        ''' </summary>
        Public Shared Function FromFile(fileInfo As System.IO.FileInfo, Optional throwNotSupported As Boolean = True) As IDDSFile
            Dim result As IDDSFile = Nothing
            Using fs As FileStream = New FileStream(fileInfo.FullName, FileMode.Open, FileAccess.Read)
                result = FromStream(fs, throwNotSupported)
            End Using
            Return result
        End Function

        ''' <summary>
        ''' The main level is read at the exact header size, and later levels are read at sizes
        ''' rounded up to whole blocks.
        ''' </summary>
        Private Shared Function FromStream(stream As Stream, throwNotSupported As Boolean) As IDDSFile
            Dim result As IDDSFile = Nothing
            Using reader As New BinaryReader(stream, UConstants.BinaryReaderEncoding, False)
                reader.ReadUInt32() 'DDS identifier
                Dim header As New DDSHeader()
                header.Read(reader, throwNotSupported)

                ' Supplies the block width and height used to round each smaller level.
                Dim formatInfo As IPixelFormatInfo = PixelFormatInfo.Create(header.UPixelFormat)

                Dim mipList As New List(Of IDDSFileMip)
                ' ReadMip works out the byte count for this level from the same format, so the
                ' reader ends up at the start of the next level.
                Dim mainMip As DDSFileMip = DDSFileMip.ReadMip(reader, header.Width, header.Height, header.UPixelFormat)
                mipList.Add(mainMip)
                ' These track the unrounded sizes, so halving follows the true image size rather
                ' than the rounded read size.
                Dim mipWidth As Integer = header.Width
                Dim mipHeight As Integer = header.Height
                ' MipMapCount includes the main image, so the levels after it are one fewer.
                For i As Long = 1 To header.MipMapCount - 1
                    ' Each side halves to no less than 1: 16x4 goes on with 8x2, 4x1, 2x1, 1x1.
                    mipWidth = Math.Max(1, mipWidth \ 2)
                    mipHeight = Math.Max(1, mipHeight \ 2)

                    ' With a 4x4 block, a 2x1 level rounds to 4x4, so its byte count covers whole
                    ' blocks. The stored mip then reports 4x4 as its size.
                    Dim roundMipX As UInteger = Numerics.RoundMultipleUp(mipWidth, formatInfo.BlockSizeX)
                    Dim roundMipY As UInteger = Numerics.RoundMultipleUp(mipHeight, formatInfo.BlockSizeY)

                    Dim mipFile As DDSFileMip = DDSFileMip.ReadMip(reader, roundMipX, roundMipY, header.UPixelFormat)
                    mipList.Add(mipFile)
                Next

                ' The list always holds at least the main level, so MipCount here is at least 1.
                result = New DDSFile(header, mipList)
            End Using
            Return result
        End Function


        ''' <summary>
        ''' Runs the checks in order and returns the message of the first one that fails. It returns
        ''' Nothing when every check passes.
        ''' </summary>
        Public Function [GetImportErrorMessage](packageTexture As ITextureInfo, mustMatchResolution As Boolean) As String Implements IDDSFile.GetImportErrorMessage
            If Me.MipCount = 0 Then Return "Cannot import DDS with 0 mipmaps"

            ' A different format is only accepted when this file is PF_A8R8G8B8 and the package
            ' format is one of B8G8R8A8ExportPixelFormats.
            If packageTexture.PixelFormat <> Me.PixelFormat Then
                If Me.PixelFormat <> UPixelFormat.PF_A8R8G8B8 OrElse Not UConstants.B8G8R8A8ExportPixelFormats.Contains(packageTexture.PixelFormat) Then
                    Return $"Cannot import DDS with pixel format {Me.PixelFormat}. Package texture format is {packageTexture.PixelFormatName}"
                End If
            End If

            '![PlayStation 3]
            If Not packageTexture.IsUITexture AndAlso
                Me.MipCount = 1 AndAlso
                Me.SizeX <> 4 AndAlso Me.SizeY <> 4 Then 'We know that this a blank texture in no UI texture
                ' Both size tests must differ from 4, so a single-level file for a non-UI texture
                ' passes if either side is 4. For example, 4x8 passes and 8x8 is rejected.
                Return $"Cannot import DDS with {Me.MipCount} mipmap. Package texture has {packageTexture.MipCount} mipmap(s)"
            End If
            '![/PlayStation 3]

            If mustMatchResolution Then
                ' When requested, the sizes must match exactly, and the later ratio checks then
                ' pass trivially.
                If Me.SizeX <> packageTexture.SizeX OrElse Me.SizeY <> packageTexture.SizeY Then
                    Return $"Cannot import DDS with resolution {Me.SizeX}x{Me.SizeY}. Different resolution from package texture: {packageTexture.SizeX}x{packageTexture.SizeY}"
                End If
            End If

            ' Unsigned division with / gives Double, and the comparison is exact. For example,
            ' 512x256 and 256x128 both give 2.0 and pass.
            Dim packageAspectRatio As Double = packageTexture.SizeX / packageTexture.SizeY
            Dim textureAspectRatio As Double = Me.SizeX / Me.SizeY

            If packageAspectRatio <> textureAspectRatio Then
                Return $"Cannot import DDS with resolution {Me.SizeX}x{Me.SizeY}. Different aspect ratio from package texture: {packageTexture.SizeX}x{packageTexture.SizeY}"
            End If


            ' Only the width is compared, because equal aspect ratios already tie the heights to
            ' the same scale.
            If Me.SizeX <> packageTexture.SizeX Then
                'Check that the image is half the size of the original
                Dim scale#
                If Me.SizeX > packageTexture.SizeX Then
                    scale = Me.SizeX / packageTexture.SizeX
                Else
                    scale = packageTexture.SizeX / Me.SizeX
                End If

                ' A width of 2048 against 512 gives a scale of 4, and 4 Mod 2 = 0 passes. A width
                ' of 768 against 512 gives 1.5, and 1.5 Mod 2 = 1.5 is rejected.
                Dim result# = scale Mod 2
                If result <> 0 Then
                    Return $"Cannot import DDS with resolution {Me.SizeX}x{Me.SizeY}. Resolution must be a power of 2 (1, 2, 4, 8...) ratio of the package texture: {packageTexture.SizeX}x{packageTexture.SizeY}"
                End If
            End If

            'Skip checking dds file size. There are multiple cases where the filesize will be wrong:
            'PVRT, and other custom DDS texture headers
            'Imports with image sizes less than the the block sizes (ex: 2x2 of a DXT1, will have DXT1 block size of 8x8)

            Return Nothing
        End Function

    End Class
End Namespace
