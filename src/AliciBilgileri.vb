''' <summary>
''' The buyer's address: the row of CARI_ADRES_W of the document's customer. No row leaves it empty.
''' </summary>
Public Class AliciBilgileri
    Public Adress As String = String.Empty
    Public Il As String = String.Empty
    Public Ilce As String = String.Empty
    Public PostaKodu As String = String.Empty
    Public Sub New(belge As Belge)
        Dim dr As DataRow = CariAdresi(belge.Cari)
        If IsNothing(dr) Then Return
        Adress = dr("ADRES").ToString()
        Il = dr("IL").ToString()
        Ilce = dr("ILCE").ToString()
        PostaKodu = dr("POSTA_KODU").ToString()
    End Sub
    ''' <summary>
    ''' The first row of CARI_ADRES_W of the given cari, or Nothing.
    ''' </summary>
    Friend Shared Function CariAdresi(cari As String) As DataRow
        Using dt = Utility.DataLayer.GetInstance.GetDataTable("SELECT * FROM CARI_ADRES_W WHERE CARI_ID=@CARI_ID", ("@CARI_ID", cari)).Value
            Return dt.Rows.Cast(Of DataRow).FirstOrDefault()
        End Using
    End Function
End Class

''' <summary>
''' The carrier: the row of CARI_ADRES_W of the document's KargoCarisi. No carrier or no row leaves it empty.
''' </summary>
Public Class KargoCarisi
    Public Il As String = String.Empty
    Public Ilce As String = String.Empty
    Public Ulke As String = String.Empty
    Public Sub New(belge As Belge)
        Dim dr As DataRow = AliciBilgileri.CariAdresi(belge.KargoCarisi)
        If IsNothing(dr) Then Return
        Il = dr("IL").ToString()
        Ilce = dr("ILCE").ToString()
        Ulke = dr("ULKE").ToString()
    End Sub
End Class
