''' <summary>
''' The sender's settings, handed in by the caller.
''' </summary>
Public Class GondericiInfo
    Public BakiyeGider As Boolean
    Public IrsaliyedeBakiyeGider As Boolean
End Class
