''' <summary>
''' The taxes that Belge.SetVergiler collects.
''' </summary>
Public Class Kdv
    Public KdvOran As Decimal
    Public MuafiyetKodu As String
    Public MuafiyetAciklama As String
    Public Tutar As Decimal
    Public Matrah As Decimal
    ''' <summary>
    ''' Only the grouping keys are set here; Tutar and Matrah start at 0 and are summed afterwards.
    ''' The SetVergiler test expects two 20% rows to give Tutar 44 and Matrah 220.
    ''' </summary>
    Public Sub New(kdvOran As Decimal, muafiyetKodu As String, muafiyetAciklama As String)
        Me.KdvOran = kdvOran
        Me.MuafiyetKodu = muafiyetKodu
        Me.MuafiyetAciklama = muafiyetAciklama
    End Sub
End Class

Public Class Otv
    Public Ad As String
    Public Kod As String
    Public Oran As Decimal
    Public Matrah As Decimal
    Public Tutar As Decimal
    Public Sub New(ad As String, kod As String, oran As Decimal)
        Me.Ad = ad
        Me.Kod = kod
        Me.Oran = oran
    End Sub
End Class

''' <summary>
''' Has no constructor. The SetVergiler test expects one Tevkif per line even when lines share a
''' code.
''' </summary>
Public Class Tevkif
    Public TevkifTutar As Decimal
    Public KdvTutar As Decimal
    Public Kod As String
    Public Ad As String
    Public Oran As Integer
End Class
