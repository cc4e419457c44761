Imports PsxfinMemoryViewer

Public Class PsxfinMemoryTests
    Implements IClassFixture(Of StandInEmulator)

    Private ReadOnly emulator As StandInEmulator

    Public Sub New(emulator As StandInEmulator)
        Me.emulator = emulator
    End Sub

    <Fact>
    Public Sub ReadsAndWritesRamAndReadsTheRegisterBlock()
        Dim memory As New PsxfinMemory()
        Assert.True(memory.Attach(emulator.Process.Id))

        memory.WriteRAMByte(&H100, &H5A)
        Assert.Equal(New Byte() {&H5A}, memory.ReadRAM(&H100, 1))
        Assert.Equal(2097152, memory.ReadRAM(0, 2097152).Length)

        Dim registers As Byte() = memory.ReadCPURegisters()
        Assert.Equal(140, registers.Length)
        Assert.Equal(&H801FFF00UI, BitConverter.ToUInt32(registers, 29 * 4))
        Assert.InRange(BitConverter.ToUInt32(registers, 32 * 4), &H80010000UI, &H80010FFCUI)
    End Sub

    <Fact>
    Public Sub AttachingToWhatIsNotTheEmulatorFailsAndDetaches()
        Dim memory As New PsxfinMemory()
        Assert.False(memory.Attach(-1))
        Assert.True(memory.Attach(emulator.Process.Id))

        Assert.False(memory.Attach(Process.GetCurrentProcess().Id))
        Assert.False(memory.IsAttached)
        Assert.Null(memory.ReadRAM(0, 16))
    End Sub

    <Fact>
    Public Sub RegistersWindowWaitsWhileTheBlockCannotBeRead()
        Dim memory As New PsxfinMemory()
        Using gone As New StandInEmulator()
            Assert.True(memory.Attach(gone.Process.Id))
        End Using
        Assert.Null(memory.ReadCPURegisters())

        Using registersForm As New CpuRegistersForm(memory)
            GetType(CpuRegistersForm).GetMethod("updateTimer_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(registersForm, {Nothing, EventArgs.Empty})
            Dim rows = RegistersWindowTests.Rows(registersForm)
            Assert.Equal(35, rows.Count)
            Assert.All(rows, Sub(row)
                                 Assert.Equal("--------", row.SubItems(2).Text)
                                 Assert.Equal("Waiting for Ptr", row.SubItems(3).Text)
                             End Sub)
        End Using
    End Sub
End Class
