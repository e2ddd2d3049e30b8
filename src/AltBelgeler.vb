' Belge only creates and keeps these; nothing in the project reads a member of them.

Public Class AltBelgeler
    Public Sub New(fis As Long, info As GondericiInfo)
    End Sub
End Class

Public Class AracSatisBilgileri
    Public Sub New(fis As Long)
    End Sub
End Class

Public Class KullaniciTanimliNotlar
    Public Sub New(fis As Long, info As GondericiInfo, bakiyeGider As Boolean)
    End Sub
End Class

Public Class OkcBilgileri
    Public Sub New(fis As Long)
    End Sub
End Class
