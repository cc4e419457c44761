Partial Class CpuRegistersForm
    Inherits System.Windows.Forms.Form

    Dim lvRegisters As ListView
End Class
