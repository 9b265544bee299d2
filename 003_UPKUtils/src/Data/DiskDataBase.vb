' Tracks a span of bytes at an absolute file offset and links it to the span that directly follows
' it on disk. Spans are linked by ChainBlocks, which checks that they are contiguous. After
' linking, ShiftDiskOffset and UpdateDiskSize carry each move or resize down the whole chain.
' Subclasses must call InitDiskDataRange before any shift or resize, and they react to changes
' through the two overridable hooks.
Imports UPK.Utils.IO
Imports UPK.Utils.PackageProfiles

Namespace Data
    ''' <summary>
    ''' Physical disk data, the offset is relative from the start of the package file
    ''' Normally two packages files compressed in different will only have 
    ''' their relative disk offsets technical height the same if all their previous chunks and packages
    ''' had the same total compress size
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class DiskDataBase
        Inherits FileDataBase
        Implements IDiskData

        ''' <summary>
        ''' Set once by InitDiskDataRange, then replaced with a new range on each shift or resize.
        ''' </summary>
        Private _diskDataRange As IDataRange
        ''' <summary>
        ''' The next span on disk; a move or size change here is passed on to it, and from it to
        ''' later spans.
        ''' </summary>
        Private _nextBlock As IDiskData

        Public ReadOnly Property DiskDataRange As IDataRange Implements IDiskData.DiskDataRange
            Get
                Return _diskDataRange
            End Get
        End Property

        Public Sub AssignNextBlock(ByVal nextBlock As IDiskData) Implements IDiskData.AssignNextBlock
            ' A span can be linked only once; UnassignNextBlock must be called before it is
            ' relinked.
            If _nextBlock IsNot Nothing Then Throw New InvalidOperationException("DiskData already initialized")
            ' For example, a span at 0x100 of size 0x20 ends at 0x11F, so the next span must start
            ' at 0x120.
            If nextBlock.DiskDataRange.Offset <> _diskDataRange.EndOffset + 1 Then Throw New InvalidOperationException(String.Format("Data block end offset {0} is not contiguous with next block start offset {1}",
                                                                                                                                     _diskDataRange.EndOffset,
                                                                                                                                     nextBlock.DiskDataRange.Offset))
            _nextBlock = nextBlock
        End Sub

        Public Sub UnassignNextBlock() Implements IDiskData.UnassignNextBlock
            _nextBlock = Nothing
        End Sub

        Public Sub ShiftDiskOffset(ByVal shiftOffset As Long) Implements IDiskData.ShiftDiskOffset
            ' A zero shift returns at once, so it neither needs an initialized range nor triggers
            ' hooks.
            If shiftOffset = 0 Then Exit Sub

            If _diskDataRange Is Nothing Then Throw New InvalidOperationException("DiskDataRange must be initialized before it can be shifted")
            _diskDataRange = DataRange.FromSize(_diskDataRange.Offset + shiftOffset, _diskDataRange.Size)
            ' The hook runs after the new range is set and before later spans move; an override
            ' that throws stops the shift from propagating.
            OnShiftDiskOffset(shiftOffset)

            ' Recursion moves every later span by the same amount, keeping the chain contiguous.
            If _nextBlock IsNot Nothing Then _nextBlock.ShiftDiskOffset(shiftOffset)
        End Sub

        Public Shared Sub ChainBlocks(ByVal blocks As IEnumerable(Of IDiskData))
            Dim orderedBlocks As IDiskData()
            ' With zero or one span there is nothing to link.
            If blocks.Count <= 1 Then Exit Sub

            orderedBlocks = blocks.OrderBy(Function(x) x.DiskDataRange.Offset).ToArray()

            For i = 0 To orderedBlocks.Count - 2
                Dim previous = orderedBlocks(i)
                Dim nextBlock = orderedBlocks(i + 1)

                ' Overlaps fail this check too. For example, a span ending at 0x11F followed by
                ' one at 0x130 reports a 16B gap.
                If previous.DiskDataRange.EndOffset + 1 <> nextBlock.DiskDataRange.Offset Then Throw New InvalidOperationException(String.Format("Gap of {0}B detected between two disk data blocks", nextBlock.DiskDataRange.Offset - (previous.DiskDataRange.EndOffset + 1)))
                ' Calling ChainBlocks again on spans that are already linked throws inside
                ' AssignNextBlock.
                previous.AssignNextBlock(nextBlock)
            Next
        End Sub

        Protected Sub InitDiskDataRange(ByVal diskOffset As Long, ByVal size As Long)
            ' The range can be set only once; later changes go through shifts and UpdateDiskSize.
            If _diskDataRange IsNot Nothing Then Throw New InvalidOperationException("DiskDataRange already initialized")
            _diskDataRange = DataRange.FromSize(diskOffset, size)
        End Sub

        Protected Sub UpdateDiskSize(ByVal newSize As Long)
            If _diskDataRange Is Nothing Then Throw New InvalidOperationException("DiskDataRange must be initialized before size can be updated")

            Dim oldSize = _diskDataRange.Size
            If oldSize <> newSize Then
                _diskDataRange = DataRange.FromSize(_diskDataRange.Offset, newSize)

                Dim sizeIncrement = newSize - oldSize
                ' The hook receives the signed change. For example, growing a span from 0x20 to
                ' 0x30 bytes passes 0x10, and the next span then shifts by 0x10.
                OnDiskSizeUpdated(oldSize, newSize, sizeIncrement)

                If _nextBlock IsNot Nothing Then _nextBlock.ShiftDiskOffset(sizeIncrement)
            End If
        End Sub

        Protected Overridable Sub OnDiskSizeUpdated(ByVal oldSize As Long, ByVal newSize As Long, ByVal increment As Long)
        End Sub

        Protected Overridable Sub OnShiftDiskOffset(ByVal shiftOffset As Long)
        End Sub

        Public MustOverride ReadOnly Property StorageName As String Implements IDiskData.StorageName

        Public MustOverride Sub WriteDiskData(ByVal writer As Writers.IUBinaryWriter, ByVal profile As IPackageProfile) Implements IDiskData.WriteDiskData
    End Class
End Namespace
