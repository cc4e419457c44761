Public Class CheatCode
    Public Property Name As String
    Public Property CodeString As String
    Public Property Address As Integer
    ''' <summary>
    ''' A byte array, so one value may span several bytes. No length is enforced here.
    ''' </summary>
    Public Property Value As Byte()
    Public Property IsEnabled As Boolean
End Class
