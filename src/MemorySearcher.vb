''' <summary>
''' Narrows a list of RAM offsets over repeated scans. A first scan fills MatchingResults and stores
''' a RAM snapshot. Each next scan filters that list against a fresh read and then replaces the
''' snapshot. The greater and less-or-equal scans return 0 until a first scan has produced a
''' snapshot.
''' </summary>
Public Class MemorySearcher
    Private psxMem As PsxfinMemory
    ''' <summary>
    ''' Offset is a byte index into the RAM buffer, counted from 0.
    ''' </summary>
    Public Structure MemoryMatch
        Public Offset As Integer
        Public Sub New(offset As Integer)
            Me.Offset = offset
        End Sub
    End Structure
    Public Property MatchingResults As List(Of MemoryMatch)
    ''' <summary>
    ''' Keyed by start offset. ApplyFreezes writes the value bytes at offset, offset+1 and onward.
    ''' </summary>
    Public Property FrozenAddresses As Dictionary(Of Integer, Byte())
    ''' <summary>
    ''' Copy of RAM taken at the latest scan. The relative scans compare each candidate's current
    ''' value against it.
    ''' </summary>
    Private previousSnapshot As Byte()
    Public Sub New(memory As PsxfinMemory)
        psxMem = memory
        MatchingResults = New List(Of MemoryMatch)()
        FrozenAddresses = New Dictionary(Of Integer, Byte())()
    End Sub
    ''' <summary>
    ''' Returns the number of matches, which is also 0 when the RAM read yields nothing.
    ''' </summary>
    Public Function FirstScan(value As UInt32, dataSize As Integer) As Integer
        MatchingResults.Clear()

        ' Snapshot the full PS1 main 2MB system RAM block array
        Dim ramSizeBytes As Integer = 2 * 1024 * 1024
        Dim ramBuffer As Byte() = psxMem.ReadRAM(0, ramSizeBytes)

        If ramBuffer Is Nothing OrElse ramBuffer.Length = 0 Then Return 0

        ' Cloned so the baseline is an array of its own, separate from the buffer being scanned.
        previousSnapshot = CType(ramBuffer.Clone(), Byte())

        ' Last start index at which dataSize bytes still fit. With 2,097,152 bytes and dataSize 4,
        ' the limit is 2,097,148, whose read ends at byte 2,097,151.
        Dim limit As Integer = ramBuffer.Length - dataSize
        For i As Integer = 0 To limit
            Dim currentVal As UInt32 = ReadValueFromBuffer(ramBuffer, i, dataSize)
            If currentVal = value Then
                MatchingResults.Add(New MemoryMatch(i))
            End If
        Next

        Return MatchingResults.Count
    End Function
    ''' <summary>
    ''' Makes every byte offset a candidate, about two million entries, so relative scans can filter
    ''' without a known value. A failed read returns -1 here, where FirstScan returns 0.
    ''' </summary>
    Public Function FirstScanUnknown() As Integer
        MatchingResults.Clear()

        Dim ramSizeBytes As Integer = 2 * 1024 * 1024
        Dim ramBuffer As Byte() = psxMem.ReadRAM(0, ramSizeBytes)

        If ramBuffer Is Nothing OrElse ramBuffer.Length = 0 Then Return -1

        ' Save full state baseline byte mapping
        previousSnapshot = CType(ramBuffer.Clone(), Byte())

        ' Add all valid dynamic index lines so the user can track anything modified later
        For i As Integer = 0 To ramBuffer.Length - 1
            MatchingResults.Add(New MemoryMatch(i))
        Next

        Return MatchingResults.Count
    End Function
    Public Function NextScanExact(value As UInt32, dataSize As Integer) As Integer
        ' With no candidates there is nothing to filter, and the snapshot is left unchanged.
        If MatchingResults.Count = 0 Then Return 0

        Dim ramSizeBytes As Integer = 2 * 1024 * 1024
        Dim ramBuffer As Byte() = psxMem.ReadRAM(0, ramSizeBytes)
        If ramBuffer Is Nothing OrElse ramBuffer.Length = 0 Then Return 0

        Dim nextMatches As New List(Of MemoryMatch)

        For Each match As MemoryMatch In MatchingResults
            ' Skips any offset whose value would run past the end of the fresh buffer, for example
            ' when the read comes back shorter than before.
            If match.Offset + dataSize <= ramBuffer.Length Then
                Dim currentVal As UInt32 = ReadValueFromBuffer(ramBuffer, match.Offset, dataSize)
                If currentVal = value Then
                    nextMatches.Add(match)
                End If
            End If
        Next

        ' Offsets dropped here are gone for good; only a new first scan brings them back.
        MatchingResults = nextMatches

        ' Keep snapshot perfectly synced with current values
        previousSnapshot = CType(ramBuffer.Clone(), Byte())
        Return MatchingResults.Count
    End Function
    Public Function NextScanGreaterThan(dataSize As Integer) As Integer
        If MatchingResults.Count = 0 OrElse previousSnapshot Is Nothing Then Return 0

        Dim ramSizeBytes As Integer = 2 * 1024 * 1024
        Dim ramBuffer As Byte() = psxMem.ReadRAM(0, ramSizeBytes)
        If ramBuffer Is Nothing OrElse ramBuffer.Length = 0 Then Return 0

        Dim nextMatches As New List(Of MemoryMatch)

        For Each match As MemoryMatch In MatchingResults
            If match.Offset + dataSize <= ramBuffer.Length Then
                Dim currentVal As UInt32 = ReadValueFromBuffer(ramBuffer, match.Offset, dataSize)
                ' Reads the same offset from the stored snapshot. For example, a 2-byte value that
                ' was 100 and is now 101 is kept.
                Dim previousVal As UInt32 = ReadValueFromBuffer(previousSnapshot, match.Offset, dataSize)

                ' Condition match: Past value was smaller than the current live value
                If currentVal > previousVal Then
                    nextMatches.Add(match)
                End If
            End If
        Next

        MatchingResults = nextMatches
        ' Replacing the snapshot makes the next relative scan compare against this scan's state,
        ' not the first one.
        previousSnapshot = CType(ramBuffer.Clone(), Byte())
        Return MatchingResults.Count
    End Function
    Public Function NextScanLessThanOrEqual(dataSize As Integer) As Integer
        If MatchingResults.Count = 0 OrElse previousSnapshot Is Nothing Then Return 0

        Dim ramSizeBytes As Integer = 2 * 1024 * 1024
        Dim ramBuffer As Byte() = psxMem.ReadRAM(0, ramSizeBytes)
        If ramBuffer Is Nothing OrElse ramBuffer.Length = 0 Then Return 0

        Dim nextMatches As New List(Of MemoryMatch)

        For Each match As MemoryMatch In MatchingResults
            If match.Offset + dataSize <= ramBuffer.Length Then
                ' Unchanged values also pass, so a value that was 5 and is still 5 stays in the
                ' list.
                Dim currentVal As UInt32 = ReadValueFromBuffer(ramBuffer, match.Offset, dataSize)
                Dim previousVal As UInt32 = ReadValueFromBuffer(previousSnapshot, match.Offset, dataSize)

                ' Condition match: Past value was larger or identical to the current live value
                If currentVal <= previousVal Then
                    nextMatches.Add(match)
                End If
            End If
        Next

        MatchingResults = nextMatches
        previousSnapshot = CType(ramBuffer.Clone(), Byte())
        Return MatchingResults.Count
    End Function
    ''' <summary>
    ''' Returns an unsigned value of 1 to 4 bytes. Any other size falls back to a single byte. Sizes
    ''' 2 and 4 use the host byte order of BitConverter.
    ''' </summary>
    Private Function ReadValueFromBuffer(buffer As Byte(), offset As Integer, dataSize As Integer) As UInt32
        Select Case dataSize
            Case 1
                Return buffer(offset)
            Case 2
                Return BitConverter.ToUInt16(buffer, offset)
            Case 3
                ' Little-endian by explicit shifts: bytes 01 02 03 give 0x030201.
                Return CUInt(buffer(offset)) Or (CUInt(buffer(offset + 1)) << 8) Or (CUInt(buffer(offset + 2)) << 16)
            Case 4
                Return BitConverter.ToUInt32(buffer, offset)
            Case Else
                Return buffer(offset)
        End Select
    End Function

    ' Frozen Address Management Utilities

    Public Function IsFrozen(offset As Integer) As Boolean
        ' Matches only the exact start key. A byte inside a multi-byte frozen value, such as
        ' offset+1, reports False.
        Return FrozenAddresses.ContainsKey(offset)
    End Function

    ''' <summary>
    ''' Writes each frozen entry once per call, so holding a value in place needs repeated calls.
    ''' Entries whose byte array is Nothing or empty are skipped.
    ''' </summary>
    Public Sub ApplyFreezes()
        If FrozenAddresses IsNot Nothing AndAlso FrozenAddresses.Count > 0 Then
            For Each kvp In FrozenAddresses
                Dim targetOffset As Integer = kvp.Key
                Dim frozenBytes As Byte() = kvp.Value

                If HasBytes(frozenBytes) Then
                    ' Write the frozen value back byte by byte
                    For j As Integer = 0 To frozenBytes.Length - 1
                        ' Bytes go to consecutive offsets; an entry at 0x100 with two bytes writes
                        ' 0x100 and 0x101.
                        psxMem.WriteRAMByte(targetOffset + j, frozenBytes(j))
                    Next
                End If
            Next
        End If
    End Sub

    Private Function HasBytes(arr As Byte()) As Boolean
        Return arr IsNot Nothing AndAlso arr.Length > 0
    End Function
End Class
