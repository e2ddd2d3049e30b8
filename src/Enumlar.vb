''' <summary>
''' Names the four kinds of document a caller can build and the print types a Belge reports as
''' FisBasimTipi.
''' </summary>
Public Class Enumlar
    Public Enum BelgeOlusturmaTipi
        Fatura
        Adisyon
        Irsaliye
        Mustahsil
    End Enum
    Public Enum BelgeBasımTipi
        [Default]
        IptalBelgesi
        Kesinti
        TOPTANISLEM
        PARABIRIMI
        Bedelsiz
        TevkifatKesiliyor
        MamulMadde
        IskontoFazla
    End Enum
End Class
