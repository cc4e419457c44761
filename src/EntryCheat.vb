Class EntryCheat
    Private cheatList As List(Of CheatCode)

    Public Sub New(cheatList As List(Of CheatCode))
        ' Holds the caller's list object itself, so later changes to that list are seen here.
        Me.cheatList = cheatList
    End Sub
End Class
