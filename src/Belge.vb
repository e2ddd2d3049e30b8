' Loads one stored receipt by id and turns it into an in-memory electronic document of one of four
' kinds, chosen by the BelgeOlusturmaTipi value given to the constructor. Each Init routine reads
' a header row from a kind-specific stored procedure and then adds one Satir per row of
' E_FATURA_FIS_DETAY. Depending on the kind, it then checks line sums against header totals,
' settles the final document number, builds the recipient and related objects, and groups tax
' rows. Last, it derives the rounded summary amounts and asks the database for the payable amount
' in words. Me is handed to Satir and AliciBilgileri while construction is still running, so any
' field they read must already be assigned before those calls.
Imports Utility
Imports Extensions

Public Class Belge
    ''' <summary>
    ''' Starts as the number passed to the constructor; BelgeNoKotrol may then replace it with
    ''' GeciciBelgeNo when that value has the expected shape.
    ''' </summary>
    Public EBelgeNo As String = String.Empty
    Public Alici As AliciBilgileri
#Region "Fiş bilgileri"
    Public FisTuru As Long
    ''' <summary>
    ''' Holds the account id as text; every Init path fills it from the Long conversion of the CARI
    ''' column, so it holds digits rather than a name.
    ''' </summary>
    Public Cari As String
    Public TefkifatToplam As Decimal
    Public Aciklama As String
    Public DovizAd As String
    Public SatirIskontoToplam As Decimal
    Public KdvToplam As Decimal
    Public SatirToplam As Decimal
    Public OtvToplam As Decimal
    Public FisIskontoToplam As Decimal
    Public Yuvarlama As Decimal
    Public Geneltoplam As Decimal
    Public VergiNumarasi As String
    Private _musteriAd As String
    ''' <summary>
    ''' Every read replaces each "&amp;" with a space, so "A&amp;B" reads back as "A B", while the
    ''' stored value keeps the ampersand.
    ''' </summary>
    Public Property MusteriAd() As String
        Get
            Return _musteriAd.Replace("&", " ")
        End Get
        Set(value As String)
            _musteriAd = value
        End Set
    End Property
    Public Email As String
    Public Adres As String
    Public VergiDairesi As String
    Public Ulke As String
    Public SevkTarihi As Date
    Public KargoCarisi As String
    Public InternetOdemeSekli As String
    Public InternetOdemeAciklamasi As String
    Public DovizAdId As Long
    Public DovizKur As Decimal
    Public IhracatGonderimSekli As String
    Public IhracatTeslimSekli As String
    Public VergiMuafiyetKodu As String
    Public Arttirim As Decimal
    ''' <summary>
    ''' Kept as the raw column text and not as a number, unlike the discount amounts around it.
    ''' </summary>
    Public FisIskontoOran As String
    Public SatildigiPazarYeri As String
    ''' <summary>
    ''' These private dates are exposed only through the Get...String functions, which format them
    ''' as yyyy-MM-dd.
    ''' </summary>
    Private _odememninYapildigiTarih As Date
    Private _gonderimTarihi As Date
    ''' <summary>
    ''' Only InitIrsaliye fills the dispatch person and plate fields; on the other paths they stay
    ''' Nothing.
    ''' </summary>
    Public SevkPersonelAdi As String
    Public SevkPersonelSoyadi As String
    Public SevkPersonelTckn As String
    Public SevkAracPlaka As String
    Public SevkDorsePlaka As String
    ''' <summary>
    ''' The dispatch address fields default to empty strings, so documents that never pick a
    ''' dispatch address still expose empty text rather than Nothing.
    ''' </summary>
    Public SevkAdressAd As String = String.Empty
    Public SevkAdress As String = String.Empty
    Public SevkIlce As String = String.Empty
    Public SevkIl As String = String.Empty
    Public SevkPostaKodu As String = String.Empty
    ''' <summary>
    ''' True as soon as any one of first name, surname or identity number is empty, so all three
    ''' must be present for a dispatch person to count.
    ''' </summary>
    Public Function PersonIsEmpty() As Boolean
        Return SevkPersonelAdi.IsEmpty OrElse SevkPersonelSoyadi.IsEmpty OrElse SevkPersonelTckn.IsEmpty
    End Function
    ''' <summary>
    ''' The withholding, Bağkur, exchange and pasture rates and amounts are set only by
    ''' InitMustahsil; the other kinds leave them at zero.
    ''' </summary>
    Public StopajOran As Decimal
    Public StopajTutar As Decimal
    Public BagkurOran As Decimal
    Public BagkurTutar As Decimal
    Public BorsaOran As Decimal
    Public BorsaTutar As Decimal
    Public MeraOran As Decimal
    Public MeraTutar As Decimal
    Private _fisTarihi As Date
    ''' <summary>
    ''' Collects the names of lines that have both a zero KdvToptanOran and a zero MuhafiyetKodu,
    ''' putting " , " before each name. Two such lines named X and Y give " , X , Y", and no
    ''' matching line gives an empty string.
    ''' </summary>
    Public Function GetMuafiyetKoduOlmayanlar() As String
        Dim result As New Text.StringBuilder()
        For Each item As Satir In Satirlar.Where(Function(s) (s.KdvToptanOran = 0 AndAlso s.MuhafiyetKodu = 0))
            result.Append(" , ")
            result.Append(item.Ad)
        Next
        Return result.ToString()
    End Function
    Private _vadeTarihi As Date
    Public Yaziyla As String
#End Region
    ''' <summary>
    ''' Filled in the row order returned by E_FATURA_FIS_DETAY, and only once during construction;
    ''' BelgeDogrula and SetVergiler run after it is filled.
    ''' </summary>
    Public Satirlar As New List(Of Satir)
    Public Kdvler As New List(Of Kdv)
    Public Otvler As New List(Of Otv)
    ''' <summary>
    ''' Unlike Kdvler and Otvler, this list is not grouped: SetVergiler appends one entry for every
    ''' tax row with a positive withholding amount.
    ''' </summary>
    Public Tefkifatlar As New List(Of Tevkif)
    Public IrsaliyeSiparis As AltBelgeler
    Public AracSatis As AracSatisBilgileri 'Bu alana sadece satır bazında verilen otomobil detayları geliyor. irsaliye ve e-faturalarda kulanılmıyor.
    Public KullaniNotlari As KullaniciTanimliNotlar
    Public OkcBilgisi As OkcBilgileri
    ''' <summary>
    ''' When the value is 5, PayableAmount and the amount in words are computed from the
    ''' tax-exclusive total instead of Geneltoplam.
    ''' </summary>
    Public FisAltTipi As Long
    ''' <summary>
    ''' Stays 0 unless InitIrsaliye reads ASIL_SATICI_CARISI.
    ''' </summary>
    Public AsilSaticiCarisi As Long = 0
    Public SevkNedeni As String = String.Empty
    Public SgkDosyaNo As String
    Private _sgkDonemBaslangic As Date
    Private _sgkDonemBitis As Date
    ''' <summary>
    ''' Raw integer from FIS_BASIM_TIPI; callers read it through the FisBasimTipi property, which
    ''' maps it to an enum value.
    ''' </summary>
    Private _fisBasimTipi As Integer
    Public GeciciBelgeNo As String
    Public PasaportNo As String
    Public PasaportTarihi As Date
    ''' <summary>
    ''' Sends the work to one Init routine per document kind. A BelgeOlusturmaTipi value not listed
    ''' in the Select leaves every field at its declared default. The Mustahsil kind gets no
    ''' GondericiInfo, so it builds none of the objects that need one.
    ''' </summary>
    Public Sub New(fis As Long, belgeNoSabiti As String, belgeOlusturmaTipi As Enumlar.BelgeOlusturmaTipi, info As GondericiInfo)
        Select Case belgeOlusturmaTipi
            Case Enumlar.BelgeOlusturmaTipi.Fatura
                InitFatura(fis, belgeNoSabiti, info)
            Case Enumlar.BelgeOlusturmaTipi.Adisyon
                InitAdisyon(fis, belgeNoSabiti, info)
            Case Enumlar.BelgeOlusturmaTipi.Irsaliye
                InitIrsaliye(fis, belgeNoSabiti, info)
            Case Enumlar.BelgeOlusturmaTipi.Mustahsil
                InitMustahsil(fis, belgeNoSabiti)
        End Select
    End Sub
    ''' <summary>
    ''' Builds the fully validated form: future-date check, line-sum check, number check, recipient,
    ''' grouped taxes, sub-documents, vehicle sale data, user notes and OKC data, then the summary
    ''' totals.
    ''' </summary>
    Private Sub InitFatura(fis As Long, belgeNoSabiti As String, info As GondericiInfo)
        Id = fis
        EBelgeNo = belgeNoSabiti
        Using dt = DataLayer.GetInstance().GetDataTable("EXEC E_FATURA_FIS @ID=" & fis).Value
            ' The procedure must return at least one row for the id; only the first row is read.
            Dim fisDr As DataRow = dt.Rows(0)
            _fisTarihi = Sabitler.Conv.CDate_(fisDr("FIS_TARIHI"))
            ' The comparison includes the time of day, so a receipt stamped later today is
            ' rejected as well as one dated on a future day.
            If _fisTarihi > Date.Now Then Throw New UtilityException("Belge tarihi bugün'den büyük olamaz !!!")
            _vadeTarihi = Sabitler.Conv.CDate_(fisDr("VADE"))
            FisTuru = Sabitler.Conv.Clng_(fisDr("FIS_TURU"), 0)
            Cari = Sabitler.Conv.Clng_(fisDr("CARI"), 0)
            SatirToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_TOPLAM"))
            FisIskontoOran = fisDr("FIS_ISKONTO_ORAN").ToString()
            FisIskontoToplam = Sabitler.Conv.Cdec_(fisDr("FIS_ISKONTO_TOPLAM"))
            SatirIskontoToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_ISKONTO_TOPLAM"))
            TefkifatToplam = Sabitler.Conv.Cdec_(fisDr("TEFKIFAT_TOPLAM"))
            KdvToplam = Sabitler.Conv.Cdec_(fisDr("KDV_TOPLAM"))
            OtvToplam = Sabitler.Conv.Cdec_(fisDr("OTV_TOPLAM"))
            Yuvarlama = Sabitler.Conv.Cdec_(fisDr("YUVARLAMA"))
            Arttirim = Sabitler.Conv.Cdec_(fisDr("ARTTIRIM"))
            Geneltoplam = Sabitler.Conv.Cdec_(fisDr("GENELTOPLAM"))

            SatildigiPazarYeri = fisDr("SATILDIGI_PAZAR_YERI").ToString().Trim()
            _odememninYapildigiTarih = Sabitler.Conv.CDate_(fisDr("ODEMEMNIN_YAPILDIGI_TARIH"))
            _gonderimTarihi = Sabitler.Conv.CDate_(fisDr("GONDERIM_TARIHI"))

            Aciklama = fisDr("ACIKLAMA").ToString()
            DovizAdId = Sabitler.Conv.Clng_(fisDr("DOVIZ_AD_ID"), 0)
            DovizAd = fisDr("DOVIZ_AD").ToString()
            DovizKur = Sabitler.Conv.Cdec_(fisDr("DOVIZ_KUR"))

            MusteriAd = fisDr("MUSTERI_AD").ToString()
            Adres = fisDr("ADRES").ToString()
            Ulke = fisDr("ULKE").ToString()
            Email = fisDr("EMAIL").ToString()
            VergiNumarasi = fisDr("VERGI_NUMARASI").ToString()
            VergiDairesi = fisDr("VERGI_DAIRESI").ToString()
            PasaportNo = fisDr("PASAPORT_NO").ToString()
            PasaportTarihi = Sabitler.Conv.CDate_(fisDr("PASAPORT_TARIHI"))

            SevkTarihi = Sabitler.Conv.CDate_(fisDr("SEVK_TARIHI"))
            KargoCarisi = fisDr("KARGO_CARISI").ToString()
            InternetOdemeSekli = fisDr("INTERNET_ODEME_SEKLI").ToString()
            InternetOdemeAciklamasi = fisDr("INTERNET_ODEME_ACIKLAMASI").ToString()
            IhracatGonderimSekli = fisDr("IHRACAT_GONDERIM_SEKLI").ToString()
            IhracatTeslimSekli = fisDr("IHRACAT_TESLIM_SEKLI").ToString()
            VergiMuafiyetKodu = fisDr("VERGI_MUAFIYET_KODU")
            ' Goes through the Uid setter, which only stores the text; it is checked and replaced
            ' when needed the first time Uid is read.
            Uid = fisDr("E_FATURA_GIDIS_KODU_GECICI").ToString()
            GeciciBelgeNo = fisDr("E_FATURA_BELGE_NO_GEICICI").ToString()
            _fisBasimTipi = Sabitler.Conv.Cint_(fisDr("FIS_BASIM_TIPI"), 0)
            FisAltTipi = Sabitler.Conv.Clng_(fisDr("FIS_ALT_TIPI"), 0)
            SgkDosyaNo = fisDr("SGK_DOSYA_NO").ToString()
            _sgkDonemBaslangic = Sabitler.Conv.CDate_(fisDr("SGK_DONEM_BASLANGIC"))
            _sgkDonemBitis = Sabitler.Conv.CDate_(fisDr("SGK_DONEM_BITIS"))
            ' Lines are loaded before the checks below, because BelgeDogrula sums Satirlar and
            ' AliciBilgileri receives the populated object.
            Using detay_dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & fis).Value
                For Each dr As DataRow In detay_dt.Rows
                    Satirlar.Add(New Satir(dr, Me))
                Next
            End Using
            ' The order matters: BelgeDogrula needs Satirlar, BelgeNoKotrol needs _fisTarihi and
            ' GeciciBelgeNo, and SetVergiler queries by Id. A failed total check throws before any
            ' tax rows or related objects are loaded.
            BelgeDogrula()
            BelgeNoKotrol()
            Alici = New AliciBilgileri(Me)
            SetVergiler()
            IrsaliyeSiparis = New AltBelgeler(fis, info)
            AracSatis = New AracSatisBilgileri(fis)
            ' Invoices and bills pass info.BakiyeGider here, while the dispatch path passes
            ' info.IrsaliyedeBakiyeGider.
            KullaniNotlari = New KullaniciTanimliNotlar(fis, info, info.BakiyeGider)
            OkcBilgisi = New OkcBilgileri(fis)

            ' Each summary amount is rounded on its own. For example, line total 1000, line
            ' discount 50, receipt discount 30, KDV 184 and ÖTV 0 give TaxExclusiveAmount 920,
            ' TaxInclusiveAmount 1104 and AllowanceTotalAmount 80. Arttirim goes only into
            ' ChargeTotalAmount and is not added to the tax-exclusive or tax-inclusive amounts.
            LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
            TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
            TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
            AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
            ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
            PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
            PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
            ' With the figures above and a withholding total of 92, this branch gives 1104 − 184 −
            ' 0 − 92 = 828. That figure replaces the rounded Geneltoplam and is also the amount
            ' sent for conversion to words.
            If (FisAltTipi = 5) Then
                PayableAmount = TaxInclusiveAmount - KdvToplam - OtvToplam - TefkifatToplam
                PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                'NOT: tevkifat toplamada geliyor. Kdv ve Ötvden sonra düşülecek !
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & PayableAmount.ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            Else
                ' The amount is formatted with the invariant culture, so the SQL literal always
                ' uses a dot as the decimal separator. A Turkish-culture comma would otherwise be
                ' read as an extra function argument.
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Follows the same steps as InitFatura but reads E_FATURA_FIS_ADISYON, and it fills in a
    ''' customer name and tax number when the header leaves them empty.
    ''' </summary>
    Private Sub InitAdisyon(fis As Long, belgeNoSabiti As String, info As GondericiInfo)
        Id = fis
        EBelgeNo = belgeNoSabiti
        Using dt = DataLayer.GetInstance().GetDataTable("EXEC E_FATURA_FIS_ADISYON @ID=" & fis).Value
            Dim fisDr As DataRow = dt.Rows(0)
            _fisTarihi = Sabitler.Conv.CDate_(fisDr("FIS_TARIHI"))
            If _fisTarihi > Date.Now Then Throw New UtilityException("Belge tarihi bugün'den büyük olamaz !!!")
            _vadeTarihi = Sabitler.Conv.CDate_(fisDr("VADE"))
            FisTuru = Sabitler.Conv.Clng_(fisDr("FIS_TURU"), 0)
            Cari = Sabitler.Conv.Clng_(fisDr("CARI"), 0)
            SatirToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_TOPLAM"))
            FisIskontoOran = fisDr("FIS_ISKONTO_ORAN").ToString()
            FisIskontoToplam = Sabitler.Conv.Cdec_(fisDr("FIS_ISKONTO_TOPLAM"))
            SatirIskontoToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_ISKONTO_TOPLAM"))
            TefkifatToplam = Sabitler.Conv.Cdec_(fisDr("TEFKIFAT_TOPLAM"))
            KdvToplam = Sabitler.Conv.Cdec_(fisDr("KDV_TOPLAM"))
            OtvToplam = Sabitler.Conv.Cdec_(fisDr("OTV_TOPLAM"))
            Yuvarlama = Sabitler.Conv.Cdec_(fisDr("YUVARLAMA"))
            Arttirim = Sabitler.Conv.Cdec_(fisDr("ARTTIRIM"))
            Geneltoplam = Sabitler.Conv.Cdec_(fisDr("GENELTOPLAM"))

            SatildigiPazarYeri = fisDr("SATILDIGI_PAZAR_YERI").ToString().Trim()
            _odememninYapildigiTarih = Sabitler.Conv.CDate_(fisDr("ODEMEMNIN_YAPILDIGI_TARIH"))
            _gonderimTarihi = Sabitler.Conv.CDate_(fisDr("GONDERIM_TARIHI"))


            Aciklama = fisDr("ACIKLAMA").ToString()
            DovizAdId = Sabitler.Conv.Clng_(fisDr("DOVIZ_AD_ID"), 0)
            DovizAd = fisDr("DOVIZ_AD").ToString()
            DovizKur = Sabitler.Conv.Cdec_(fisDr("DOVIZ_KUR"))

            MusteriAd = fisDr("MUSTERI_AD").ToString()
            ' An empty customer name is replaced with a fixed generic label, so later consumers
            ' always see a name.
            If MusteriAd.ExEmpty Then MusteriAd = "Muhtelif Müşteri"
            Adres = fisDr("ADRES").ToString()
            Ulke = fisDr("ULKE").ToString()
            Email = fisDr("EMAIL").ToString()
            VergiNumarasi = fisDr("VERGI_NUMARASI").ToString()
            ' An empty tax number is replaced with a fixed value of eleven digits.
            If VergiNumarasi.ExEmpty Then VergiNumarasi = "11111111111"
            VergiDairesi = fisDr("VERGI_DAIRESI").ToString()
            PasaportNo = fisDr("PASAPORT_NO").ToString()
            PasaportTarihi = Sabitler.Conv.CDate_(fisDr("PASAPORT_TARIHI"))
            SevkTarihi = Sabitler.Conv.CDate_(fisDr("SEVK_TARIHI"))
            KargoCarisi = fisDr("KARGO_CARISI").ToString()
            InternetOdemeSekli = fisDr("INTERNET_ODEME_SEKLI").ToString()
            InternetOdemeAciklamasi = fisDr("INTERNET_ODEME_ACIKLAMASI").ToString()
            IhracatGonderimSekli = fisDr("IHRACAT_GONDERIM_SEKLI").ToString()
            IhracatTeslimSekli = fisDr("IHRACAT_TESLIM_SEKLI").ToString()
            VergiMuafiyetKodu = fisDr("VERGI_MUAFIYET_KODU")
            Uid = fisDr("E_FATURA_GIDIS_KODU_GECICI").ToString()
            GeciciBelgeNo = fisDr("E_FATURA_BELGE_NO_GEICICI").ToString()
            _fisBasimTipi = Sabitler.Conv.Cint_(fisDr("FIS_BASIM_TIPI"), 0)
            FisAltTipi = Sabitler.Conv.Clng_(fisDr("FIS_ALT_TIPI"), 0)
            SgkDosyaNo = fisDr("SGK_DOSYA_NO").ToString()
            _sgkDonemBaslangic = Sabitler.Conv.CDate_(fisDr("SGK_DONEM_BASLANGIC"))
            _sgkDonemBitis = Sabitler.Conv.CDate_(fisDr("SGK_DONEM_BITIS"))
            Using detay_dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & fis).Value
                For Each dr As DataRow In detay_dt.Rows
                    Satirlar.Add(New Satir(dr, Me))
                Next
            End Using
            BelgeDogrula()
            BelgeNoKotrol()
            Alici = New AliciBilgileri(Me)
            SetVergiler()
            IrsaliyeSiparis = New AltBelgeler(fis, info)
            AracSatis = New AracSatisBilgileri(fis)
            KullaniNotlari = New KullaniciTanimliNotlar(fis, info, info.BakiyeGider)
            OkcBilgisi = New OkcBilgileri(fis)

            LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
            TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
            TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
            AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
            ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
            PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
            PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
            If (FisAltTipi = 5) Then
                PayableAmount = TaxInclusiveAmount - KdvToplam - OtvToplam - TefkifatToplam
                PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                'NOT: tevkifat toplamada geliyor. Kdv ve Ötvden sonra düşülecek !
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & PayableAmount.ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            Else
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Dispatch path: it reads E_IRSALIYE_FIS and skips the due date, SetVergiler and the
    ''' vehicle-sale and OKC objects. It adds the original seller account, the dispatch reason, the
    ''' dispatch person and plates, and a chosen dispatch address.
    ''' </summary>
    Private Sub InitIrsaliye(fis As Long, belgeNoSabiti As String, info As GondericiInfo)
        Id = fis
        EBelgeNo = belgeNoSabiti
        Using dt = DataLayer.GetInstance().GetDataTable("EXEC E_IRSALIYE_FIS @ID=" & fis).Value
            Dim fisDr As DataRow = dt.Rows(0)
            _fisTarihi = Sabitler.Conv.CDate_(fisDr("FIS_TARIHI"))
            If _fisTarihi > Date.Now Then Throw New UtilityException("Belge tarihi bugün'den büyük olamaz !!!")
            FisTuru = Sabitler.Conv.Clng_(fisDr("FIS_TURU"), 0)
            Cari = Sabitler.Conv.Clng_(fisDr("CARI"), 0)
            SatirToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_TOPLAM"))
            FisIskontoOran = fisDr("FIS_ISKONTO_ORAN").ToString()
            FisIskontoToplam = Sabitler.Conv.Cdec_(fisDr("FIS_ISKONTO_TOPLAM"))
            SatirIskontoToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_ISKONTO_TOPLAM"))
            TefkifatToplam = Sabitler.Conv.Cdec_(fisDr("TEFKIFAT_TOPLAM"))
            KdvToplam = Sabitler.Conv.Cdec_(fisDr("KDV_TOPLAM"))
            OtvToplam = Sabitler.Conv.Cdec_(fisDr("OTV_TOPLAM"))
            Yuvarlama = Sabitler.Conv.Cdec_(fisDr("YUVARLAMA"))
            Arttirim = Sabitler.Conv.Cdec_(fisDr("ARTTIRIM"))
            Geneltoplam = Sabitler.Conv.Cdec_(fisDr("GENELTOPLAM"))

            Aciklama = fisDr("ACIKLAMA").ToString()
            DovizAdId = Sabitler.Conv.Clng_(fisDr("DOVIZ_AD_ID"), 0)
            DovizAd = fisDr("DOVIZ_AD").ToString()
            DovizKur = Sabitler.Conv.Cdec_(fisDr("DOVIZ_KUR"))

            MusteriAd = fisDr("MUSTERI_AD").ToString()
            Adres = fisDr("ADRES").ToString()
            Ulke = fisDr("ULKE").ToString()
            Email = fisDr("EMAIL").ToString()
            VergiNumarasi = fisDr("VERGI_NUMARASI").ToString()
            VergiDairesi = fisDr("VERGI_DAIRESI").ToString()
            PasaportNo = fisDr("PASAPORT_NO").ToString()
            PasaportTarihi = Sabitler.Conv.CDate_(fisDr("PASAPORT_TARIHI"))
            SevkTarihi = Sabitler.Conv.CDate_(fisDr("SEVK_TARIHI"))
            KargoCarisi = fisDr("KARGO_CARISI").ToString()
            InternetOdemeSekli = fisDr("INTERNET_ODEME_SEKLI").ToString()
            InternetOdemeAciklamasi = fisDr("INTERNET_ODEME_ACIKLAMASI").ToString()
            IhracatGonderimSekli = fisDr("IHRACAT_GONDERIM_SEKLI").ToString()
            IhracatTeslimSekli = fisDr("IHRACAT_TESLIM_SEKLI").ToString()
            VergiMuafiyetKodu = fisDr("VERGI_MUAFIYET_KODU")
            Uid = fisDr("E_FATURA_GIDIS_KODU_GECICI").ToString()
            GeciciBelgeNo = fisDr("E_FATURA_BELGE_NO_GEICICI").ToString()
            _fisBasimTipi = Sabitler.Conv.Cint_(fisDr("FIS_BASIM_TIPI"), 0)
            FisAltTipi = Sabitler.Conv.Clng_(fisDr("FIS_ALT_TIPI"), 0)
            ' Only this path reads ASIL_SATICI_CARISI and SEVK_NEDENI, so the header of the
            ' dispatch procedure must supply both columns.
            AsilSaticiCarisi = Sabitler.Conv.Clng_(fisDr("ASIL_SATICI_CARISI"), 0)
            SevkNedeni = fisDr("SEVK_NEDENI").ToString()
            Using detay_dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & fis).Value
                For Each dr As DataRow In detay_dt.Rows
                    Satirlar.Add(New Satir(dr, Me))
                Next
            End Using
            BelgeDogrula()
            BelgeNoKotrol()
            ' Alici must be built here, before the address selection below, because
            ' AliciAdresiniSefkAdresineAta copies from it.
            Alici = New AliciBilgileri(Me)
            IrsaliyeSiparis = New AltBelgeler(fis, info)
            KullaniNotlari = New KullaniciTanimliNotlar(fis, info, info.IrsaliyedeBakiyeGider)

            LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
            TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
            TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
            AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
            ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
            PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
            PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
            If (FisAltTipi = 5) Then
                PayableAmount = TaxInclusiveAmount - KdvToplam - OtvToplam - TefkifatToplam
                PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                'NOT: tevkifat toplamada geliyor. Kdv ve Ötvden sonra düşülecek !
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & PayableAmount.ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            Else
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            End If
            ' Splits the trimmed full name on single spaces, and the last piece becomes the
            ' surname. Because of this, repeated spaces inside the name produce empty middle
            ' pieces but do not change which piece is last.
            Dim personadi As String() = fisDr("SEVK_PERSONEL_AD").ToString().Trim.Split(" "c)

            SevkPersonelSoyadi = personadi(personadi.Length - 1)
            ' For "A B C" the surname is "C" and the first name is the trimmed text without its
            ' last three characters, "A B". A single word "A" becomes both first name and surname,
            ' and an empty column gives two empty strings.
            SevkPersonelAdi = If(personadi.Length > 1, fisDr("SEVK_PERSONEL_AD").ToString().Trim.Substring(0, fisDr("SEVK_PERSONEL_AD").ToString().Trim.Length - SevkPersonelSoyadi.Length), personadi(0)).Trim
            SevkPersonelTckn = fisDr("SEVK_PERSONEL_TCKN").ToString()
            SevkAracPlaka = fisDr("SEVK_ARAC_PLAKA").ToString
            SevkDorsePlaka = fisDr("SEVK_DORSE_PLAKA").ToString

            'Sevk adresi seçimi
            Dim carAdressInfo_cari As Long = Sabitler.Conv.Clng_(fisDr("CARI_ADRES"), 0)
            ' Compares the account's own address id with the shipping address id chosen on the
            ' receipt.
            Dim carAdressInfo_gidis As Long = Sabitler.Conv.Clng_(fisDr("GONDERIM_ADRESI"), 0)
            ' A separate shipping address is looked up in CARI_ADRES_W only when the two ids
            ' differ; when they are equal, the recipient's address is reused.
            If carAdressInfo_cari <> carAdressInfo_gidis Then
                Using gonderim_Adres_Info As DataTable = DataLayer.GetInstance.GetDataTable("SELECT * FROM CARI_ADRES_W WHERE ADRES_ID=" & carAdressInfo_gidis).Value
                    ' If the lookup returns no table or no row, it falls back to the recipient's
                    ' address instead of leaving the fields empty.
                    If Not IsNothing(gonderim_Adres_Info) AndAlso gonderim_Adres_Info.Rows.Count > 0 Then
                        SevkAdressAd = gonderim_Adres_Info.Rows(0)("ADRESADI")
                        SevkAdress = gonderim_Adres_Info.Rows(0)("ADRES").ToString
                        SevkIl = gonderim_Adres_Info.Rows(0)("IL")
                        SevkIlce = gonderim_Adres_Info.Rows(0)("ILCE")
                        SevkPostaKodu = gonderim_Adres_Info.Rows(0)("POSTA_KODU")
                    Else
                        AliciAdresiniSefkAdresineAta()
                    End If
                End Using
            Else
                AliciAdresiniSefkAdresineAta()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies street, province, district and postal code from Alici and clears the address label.
    ''' It therefore needs Alici to have been built already.
    ''' </summary>
    Private Sub AliciAdresiniSefkAdresineAta()
        SevkAdressAd = ""
        SevkAdress = Alici.Adress
        SevkIl = Alici.Il
        SevkIlce = Alici.Ilce
        SevkPostaKodu = Alici.PostaKodu
    End Sub
    ''' <summary>
    ''' Producer-receipt path: it has no future-date check, no BelgeDogrula and no SetVergiler. It
    ''' reads the withholding and levy rates and amounts from E_MUSTAHSIL_FIS.
    ''' </summary>
    Private Sub InitMustahsil(fis As Long, belgeNoSabiti As String)
        Id = fis
        EBelgeNo = belgeNoSabiti
        Using dt = DataLayer.GetInstance().GetDataTable("EXEC E_MUSTAHSIL_FIS @ID=" & fis).Value
            Dim fisDr As DataRow = dt.Rows(0)
            FisTuru = Sabitler.Conv.Clng_(fisDr("FIS_TURU"), 0)
            Cari = Sabitler.Conv.Clng_(fisDr("CARI"), 0)
            _fisTarihi = Sabitler.Conv.CDate_(fisDr("FIS_TARIHI"))
            SatirToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_TOPLAM"))
            FisIskontoOran = fisDr("FIS_ISKONTO_ORAN").ToString()
            FisIskontoToplam = Sabitler.Conv.Cdec_(fisDr("FIS_ISKONTO_TOPLAM"))
            SatirIskontoToplam = Sabitler.Conv.Cdec_(fisDr("SATIR_ISKONTO_TOPLAM"))
            TefkifatToplam = Sabitler.Conv.Cdec_(fisDr("TEFKIFAT_TOPLAM"))
            KdvToplam = Sabitler.Conv.Cdec_(fisDr("KDV_TOPLAM"))
            OtvToplam = Sabitler.Conv.Cdec_(fisDr("OTV_TOPLAM"))
            Yuvarlama = Sabitler.Conv.Cdec_(fisDr("YUVARLAMA"))
            Arttirim = Sabitler.Conv.Cdec_(fisDr("ARTTIRIM"))
            Geneltoplam = Sabitler.Conv.Cdec_(fisDr("GENELTOPLAM"))
            Aciklama = fisDr("ACIKLAMA").ToString()
            DovizAdId = Sabitler.Conv.Clng_(fisDr("DOVIZ_AD_ID"), 0)
            DovizAd = fisDr("DOVIZ_AD").ToString()
            DovizKur = Sabitler.Conv.Cdec_(fisDr("DOVIZ_KUR"))

            MusteriAd = fisDr("MUSTERI_AD").ToString()
            Adres = fisDr("ADRES").ToString()
            Ulke = fisDr("ULKE").ToString()
            Email = fisDr("EMAIL").ToString()
            VergiNumarasi = fisDr("VERGI_NUMARASI").ToString()
            VergiDairesi = fisDr("VERGI_DAIRESI").ToString()
            PasaportNo = fisDr("PASAPORT_NO").ToString()
            PasaportTarihi = Sabitler.Conv.CDate_(fisDr("PASAPORT_TARIHI"))
            SevkTarihi = Sabitler.Conv.CDate_(fisDr("SEVK_TARIHI"))
            KargoCarisi = fisDr("KARGO_CARISI").ToString()
            InternetOdemeSekli = fisDr("INTERNET_ODEME_SEKLI").ToString()
            InternetOdemeAciklamasi = fisDr("INTERNET_ODEME_ACIKLAMASI").ToString()
            IhracatGonderimSekli = fisDr("IHRACAT_GONDERIM_SEKLI").ToString()
            IhracatTeslimSekli = fisDr("IHRACAT_TESLIM_SEKLI").ToString()
            VergiMuafiyetKodu = fisDr("VERGI_MUAFIYET_KODU")
            Uid = fisDr("E_FATURA_GIDIS_KODU_GECICI").ToString()
            GeciciBelgeNo = fisDr("E_FATURA_BELGE_NO_GEICICI").ToString()
            _fisBasimTipi = Sabitler.Conv.Cint_(fisDr("FIS_BASIM_TIPI"), 0)
            FisAltTipi = Sabitler.Conv.Clng_(fisDr("FIS_ALT_TIPI"), 0)
            Using detay_dt = DataLayer.GetInstance.GetDataTable("EXEC E_FATURA_FIS_DETAY @ID=" & fis).Value
                For Each dr As DataRow In detay_dt.Rows
                    Satirlar.Add(New Satir(dr, Me))
                Next
            End Using
            ' Only the document number is checked here; line sums are not compared against the
            ' header on this path.
            BelgeNoKotrol()
            Alici = New AliciBilgileri(Me)

            LineExtensionAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam)
            TaxExclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam)
            TaxInclusiveAmount = Aritmetik.GetInstance.Yuvarla(SatirToplam - SatirIskontoToplam - FisIskontoToplam + KdvToplam + OtvToplam)
            AllowanceTotalAmount = Aritmetik.GetInstance.Yuvarla(SatirIskontoToplam + FisIskontoToplam)
            ChargeTotalAmount = Aritmetik.GetInstance.Yuvarla(Arttirim)
            PayableRoundingAmount = Aritmetik.GetInstance.Yuvarla(Yuvarlama)
            PayableAmount = Aritmetik.GetInstance.Yuvarla(Geneltoplam)
            If (FisAltTipi = 5) Then
                PayableAmount = TaxInclusiveAmount - KdvToplam - OtvToplam - TefkifatToplam
                PayableAmount = Aritmetik.GetInstance.Yuvarla(PayableAmount)
                'NOT: tevkifat toplamada geliyor. Kdv ve Ötvden sonra düşülecek !
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & PayableAmount.ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            Else
                Yaziyla = DataLayer.GetInstance().GetString("SELECT [dbo].[RAKAMYAZIYA] (" & Aritmetik.GetInstance.Yuvarla(Geneltoplam).ToString(CultureInfo.InvariantCulture) & ",1," & DovizAdId & ")").Value
            End If

            ' Rates and amounts alike are passed through Yuvarla, so a rate keeps only the
            ' precision that Yuvarla allows.
            StopajOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("STOPAJ_ORAN")))
            StopajTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("STOPAJ_TUTAR")))
            BorsaOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("BORSA_ORAN")))
            BorsaTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("BORSA_TUTAR")))
            BagkurOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("BAGKUR_ORAN")))
            BagkurTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("BAGKUR_TUTAR")))
            MeraOran = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("MERA_ORAN")))
            MeraTutar = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(fisDr("MERA_TUTAR")))
        End Using
    End Sub
    ''' <summary>
    ''' Builds a KargoCarisi from this document and throws at the first empty field, checked in the
    ''' order province, district, country. A value missing both province and country is therefore
    ''' reported as a province error.
    ''' </summary>
    Public Function GetKargoBilgileri() As KargoCarisi
        Dim result As New KargoCarisi(Me)
        If result.Il.IsEmpty Then Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { IL }", "AliciBilgileri.GerKargoBilgileri")
        If result.Ilce.IsEmpty Then Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { ILÇE }", "AliciBilgileri.GerKargoBilgileri")
        If result.Ulke.IsEmpty Then Throw New UtilityException("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır { ÜLKE }", "AliciBilgileri.GerKargoBilgileri")
        Return result
    End Function
    ''' <summary>
    ''' Reads per-rate tax rows for Id and groups them into Kdvler and Otvler, adding one Tevkif per
    ''' row that has a positive withholding amount. It adds onto whatever the lists already hold, so
    ''' it is meant to run once per instance.
    ''' </summary>
    Private Sub SetVergiler()
        Using dt = DataLayer.GetInstance().GetDataTable("EXEC E_FATURA_FIS_VERGILER @ID=" & Id).Value
            For Each dr As DataRow In dt.Rows
                Dim kdvOran As Decimal = Sabitler.Conv.Cdec_(dr("KDV_TOPTAN"))
                Dim muafiyetKodu As String = dr("MUHAFIYET_KODU").ToString.Trim
                Dim muafiyetAciklama As String = dr("MUAFIYET_ACIKLAMA").ToString.Trim

                ' Rows with the same rate, exemption code and exemption text are merged. For
                ' example, two rows at rate 20 with empty codes and KDV of 10 and 6 end up as a
                ' single Kdv with Tutar 16 and with their bases added together.
                Dim _kdv As Kdv = Kdvler.Where(Function(x) x.KdvOran = kdvOran AndAlso x.MuafiyetKodu = muafiyetKodu AndAlso x.MuafiyetAciklama = muafiyetAciklama).FirstOrDefault
                If IsNothing(_kdv) Then
                    _kdv = New Kdv(kdvOran, muafiyetKodu, muafiyetAciklama)
                    Me.Kdvler.Add(_kdv)
                End If
                _kdv.Tutar += Sabitler.Conv.Cdec_(dr("TOPLAM_KDV"))
                _kdv.Matrah += Sabitler.Conv.Cdec_(dr("TOPLAM_KDV_MATRAHI"))

                ' ÖTV rows are considered only when the header ÖTV total is positive, and then
                ' only rows with a positive rounded ÖTV amount count.
                If OtvToplam > 0 Then
                    Dim otvTutar As Decimal = Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(dr("TOPLAM_OTV")))
                    If otvTutar > 0 Then
                        Dim ad As String = dr("STOK_OTV_LISTE_AD").ToString()
                        Dim kod As String = dr("STOK_OTV_LISTE_KOD").ToString()
                        Dim oran As Decimal = Sabitler.Conv.Cdec_(dr("OTV_ORAN"))

                        Dim _otv As Otv = Me.Otvler.Where(Function(x) x.Ad = ad AndAlso x.Kod = kod AndAlso x.Oran = oran).FirstOrDefault
                        If IsNothing(_otv) Then
                            _otv = New Otv(ad, kod, oran)
                            Me.Otvler.Add(_otv)
                        End If
                        ' The ÖTV base starts from the row's KDV base. When the row says ÖTV is
                        ' included in that base, the ÖTV is taken back out: a KDV base of 1100
                        ' with ÖTV of 100 leaves an ÖTV base of 1000.
                        _otv.Matrah += Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(dr("TOPLAM_KDV_MATRAHI")))
                        If Sabitler.Conv.CBool_(dr("KDV_MATRAHINA_DAHILMI"), False) Then _otv.Matrah -= Aritmetik.GetInstance.Yuvarla(Sabitler.Conv.Cdec_(dr("TOPLAM_OTV")))
                        _otv.Tutar += otvTutar
                    End If
                End If
                ' Withholding entries are built only when the header withholding total is
                ' positive; the rate is stored as an integer from the TEVKIF column.
                If TefkifatToplam > 0 Then
                    Dim tutar As Decimal = Sabitler.Conv.Cdec_(dr("TOPLAM_TEVKIF"))
                    If tutar > 0 Then
                        Tefkifatlar.Add(New Tevkif With {
                                        .TevkifTutar = tutar,
                                    .KdvTutar = Sabitler.Conv.Cdec_(dr("TOPLAM_KDV")),
                                    .Kod = dr("TEVKIFAT_KODU").ToString(),
                                    .Ad = dr("TEVKIFAT_LISTE_ADI").ToString(),
                                    .Oran = Sabitler.Conv.Cint_(dr("TEVKIF"), 0)})
                    End If
                End If
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Accepts GeciciBelgeNo as the document number only when it is exactly 16 characters long
    ''' after trimming. Its first three characters must not be numeric, its next four must equal the
    ''' receipt year or the year before, and its last nine must be numeric and greater than zero.
    ''' Otherwise EBelgeNo keeps the constructor value.
    ''' </summary>
    Private Sub BelgeNoKotrol()
        GeciciBelgeNo = GeciciBelgeNo.Trim()
        ' Mid counts from 1, so the pieces are characters 1–3, 4–7 and 8–16. The numeric checks
        ' let a value such as "A1B" pass as a prefix, since IsNumeric is false for it.
        Dim prefix As String = Mid(GeciciBelgeNo, 1, 3)
        Dim yil As Integer = Sabitler.Conv.Cint_(Mid(GeciciBelgeNo, 4, 4))
        Dim sira As String = Mid(GeciciBelgeNo, 8, 9)
        ' Allowing the previous year keeps a number taken near the year boundary valid for a
        ' receipt dated in the new year.
        If GeciciBelgeNo.Length = 16 AndAlso Not IsNumeric(prefix) AndAlso (yil = _fisTarihi.Year OrElse yil = _fisTarihi.Year - 1) AndAlso IsNumeric(sira) AndAlso (Sabitler.Conv.Clng_(sira) > 0) Then
            EBelgeNo = GeciciBelgeNo
        End If
    End Sub
    ''' <summary>
    ''' The custom pattern always gives year-month-day with dashes, whatever the current culture; an
    ''' unset date gives its default value formatted the same way.
    ''' </summary>
    Public Function GetDateString() As String
        Return _fisTarihi.ToString("yyyy-MM-dd")
    End Function
    Public Function GetVadeDateString() As String
        Return _vadeTarihi.ToString("yyyy-MM-dd")
    End Function
    Public Function GetDateGonderimString() As String
        Return _gonderimTarihi.ToString("yyyy-MM-dd")
    End Function
    Public Function GetDateOdemeString() As String
        Return _odememninYapildigiTarih.ToString("yyyy-MM-dd")
    End Function
    ''' <summary>
    ''' Takes eight characters from the 12th position of the default, culture-dependent string form
    ''' of the receipt date. With a "dd.MM.yyyy HH:mm:ss" layout this yields "HH:mm:ss".
    ''' </summary>
    Public Function GetTimeString() As String
        Return Mid(_fisTarihi.ToString, 12, 8)
    End Function
    Public Function SgkDonemBaslangicGet() As String
        Return _sgkDonemBaslangic.ToString("yyyy-MM-dd")
    End Function
    Public Function SgkDonemBitisGet() As String
        Return _sgkDonemBitis.ToString("yyyy-MM-dd")
    End Function
#Region "Validasyonlar"
    ''' <summary>
    ''' Backing store for Uid; it is filled from the header column and replaced by GetUid when it is
    ''' not a valid GUID.
    ''' </summary>
    Private _geciciUid As String
    ''' <summary>
    ''' Parametre olarak kullanılan default değer yoksa değer alanda kayıtlı. normalde oluşması gereklidir.
    ''' </summary>
    Public Property Uid() As String
        Get
            Return GetUid()
        End Get
        Set(value As String)
            _geciciUid = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored value when Util.IsGuid accepts it. Otherwise it generates a new GUID and
    ''' writes it back to the FIS row, so later reads, in this instance or after a reload, get the
    ''' same value. It needs Id set, which every Init path does first.
    ''' </summary>
    Public Function GetUid() As String
        If Utility.Util.IsGuid(_geciciUid) = False Then
            _geciciUid = Guid.NewGuid.ToString
            DataLayer.GetInstance.SaveRow("UPDATE FIS SET E_FATURA_GIDIS_KODU_GECICI ='" & _geciciUid & "' WHERE ID = " & Id)
        End If
        Return _geciciUid
    End Function
    ''' <summary>
    ''' Runs POS_MASA_BOLUM_ADIYON for this receipt id and returns the single text value it yields.
    ''' </summary>
    Public Function GetMasaName() As String
        Return DataLayer.GetInstance.GetString("EXEC POS_MASA_BOLUM_ADIYON @ID=" & Id).Value
    End Function
    ''' <summary>
    ''' Maps the stored integer to an enum value. Any code not listed, such as 0, 7 or 9, falls
    ''' through to Default.
    ''' </summary>
    Public ReadOnly Property FisBasimTipi As Enumlar.BelgeBasımTipi
        Get
            Select Case Me._fisBasimTipi
                Case 3 'Iptal Belgesi'
                    Return Enumlar.BelgeBasımTipi.IptalBelgesi
                Case 4 'Kesinti'
                    Return Enumlar.BelgeBasımTipi.Kesinti
                Case 5 'Ozet'
                    Return Enumlar.BelgeBasımTipi.TOPTANISLEM
                Case 6 'Tum'
                    Return Enumlar.BelgeBasımTipi.PARABIRIMI
                Case 8 'bedelsiz'
                    Return Enumlar.BelgeBasımTipi.Bedelsiz
                Case 10 'tevkifat Müşterisi'
                    Return Enumlar.BelgeBasımTipi.TevkifatKesiliyor
                Case 11 'mamul madde'
                    Return Enumlar.BelgeBasımTipi.MamulMadde
                Case 13 'iskonto fazla'
                    Return Enumlar.BelgeBasımTipi.IskontoFazla
                Case Else
                    Return Enumlar.BelgeBasımTipi.Default 'iskonto Az
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Sums Tutar, line discount, ÖTV, KDV and withholding over every line and compares each sum
    ''' with its header total. It throws on the first mismatch, in that order. The receipt-level
    ''' discount is not part of this comparison.
    ''' </summary>
    Private Sub BelgeDogrula()
        Dim SatirToplamI, SatirIskontoToplamI, OtvToplamI, KdvToplamI, TevkifToplamI As Decimal
        For Each _satir In Satirlar
            SatirToplamI += _satir.Tutar
            SatirIskontoToplamI += _satir.ToplamSatirIskontosu
            OtvToplamI += _satir.ToplamOtv
            KdvToplamI += _satir.ToplamKdv
            TevkifToplamI += _satir.ToplamTevkif
        Next

        'Belgeye gönderilen alanların toplamı satırlardan hesap edilip karşılaştırılması yapılmaktadır.
        If Fark_1_KurustanFazka(SatirToplamI, SatirToplam) Then Throw New UtilityException("Satır toplamlarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        If Fark_1_KurustanFazka(SatirIskontoToplamI, SatirIskontoToplam) Then Throw New UtilityException("Satır iskonto topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        If Fark_1_KurustanFazka(OtvToplamI, OtvToplam) Then Throw New UtilityException("Ötv topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        If Fark_1_KurustanFazka(KdvToplamI, KdvToplam) Then Throw New UtilityException("Kdv topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
        If Fark_1_KurustanFazka(TevkifToplamI, TefkifatToplam) Then Throw New UtilityException("Tevkifat topmallarında hata var fişi kotrol ediniz", "Belge.BelgeDogrula")
    End Sub
    ''' <summary>
    ''' Rounds both values with Yuvarla and reports a mismatch only when they differ by more than
    ''' 0.01. Rounded values of 100.00 and 100.01 pass, while 100.00 and 100.02 fail.
    ''' </summary>
    Private Function Fark_1_KurustanFazka(deger1 As Decimal, dege2 As Decimal) As Boolean
        If (Math.Abs(Aritmetik.GetInstance.Yuvarla(deger1) - Aritmetik.GetInstance.Yuvarla(dege2))) > 0.01 Then
            Return True
        End If
        Return False
    End Function
#End Region
#Region "Fiş - İrsaliye Tablarına yazılan yeni özel alanlar"
#Region "Zengin Fatura alanlarından.."
    ''' <summary>
    ''' These summary amounts are set at the end of each Init routine from the header totals, and
    ''' each one is rounded separately.
    ''' </summary>
    Public LineExtensionAmount As Decimal
    Public TaxExclusiveAmount As Decimal
    Public TaxInclusiveAmount As Decimal
    Public AllowanceTotalAmount As Decimal
    Public ChargeTotalAmount As Decimal
    Public PayableRoundingAmount As Decimal
    Public PayableAmount As Decimal
    ''' <summary>
    ''' Receipt id given to the constructor; SetVergiler, GetUid and GetMasaName all query by it.
    ''' </summary>
    Public Id As Long
#End Region
#End Region
End Class
