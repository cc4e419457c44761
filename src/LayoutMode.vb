''' <summary>
''' Declares no members, so it carries no state or behavior.
''' </summary>
Class LayoutMode
End Class
