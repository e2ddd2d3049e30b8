''' <summary>
''' One line of E_FATURA_FIS_DETAY.
''' </summary>
Public Class Satir
    Public Ad As String
    Public Tutar As Decimal
    Public ToplamSatirIskontosu As Decimal
    Public ToplamKdv As Decimal
    Public ToplamOtv As Decimal
    Public ToplamTevkif As Decimal
    Public KdvToptanOran As Decimal
    Public MuhafiyetKodu As Integer
    ''' <summary>
    ''' Every amount goes through Conv, so a NULL or unreadable column gives 0 instead of an
    ''' exception.
    ''' </summary>
    Public Sub New(dr As DataRow, belge As Belge)
        Ad = dr("AD").ToString()
        Tutar = Utility.Sabitler.Conv.Cdec_(dr("TUTAR"))
        ToplamSatirIskontosu = Utility.Sabitler.Conv.Cdec_(dr("TOPLAM_SATIR_ISKONTOSU"))
        ToplamKdv = Utility.Sabitler.Conv.Cdec_(dr("TOPLAM_KDV"))
        ToplamOtv = Utility.Sabitler.Conv.Cdec_(dr("TOPLAM_OTV"))
        ToplamTevkif = Utility.Sabitler.Conv.Cdec_(dr("TOPLAM_TEVKIF"))
        KdvToptanOran = Utility.Sabitler.Conv.Cdec_(dr("KDV_TOPTAN"))
        ' With default 0, a NULL code and a stored 0 look alike. The GetMuafiyetKoduOlmayanlar
        ' test expects both kinds of row to be listed as lacking a code.
        MuhafiyetKodu = Utility.Sabitler.Conv.Cint_(dr("MUHAFIYET_KODU"), 0)
    End Sub
End Class
