' Builds each Belge through its public constructor on the stand-in for SQL Server (stubs/), with a
' database made from stubs/schema.sql plus the test's own rows. One class: DataLayer has one connection.
Public Class BelgeTests
    ''' <summary>
    ''' Two addresses of customer 100. The Fatura test expects the buyer's address from the row with
    ''' ADRES_ID 10, and the Irsaliye tests point CARI_ADRES and GONDERIM_ADRESI at 10 and 11.
    ''' </summary>
    Private Const Adresler As String = "INSERT INTO CARI_ADRES_W (ADRES_ID, CARI_ID, ADRESADI, ADRES, IL, ILCE, POSTA_KODU, ULKE) VALUES
        (10, 100, 'Merkez', 'Atatürk Cad. 1', 'Ankara', 'Çankaya', '06420', 'Türkiye'),
        (11, 100, 'Depo', 'Sanayi Sit. 5', 'Ankara', 'Sincan', '06930', 'Türkiye');"

    ''' <summary>
    ''' A new database with fis 1 of 2026-12-01 10:30 for customer 100, then sql with degerler as @p0, @p1, ….
    ''' </summary>
    Private Shared Sub Veritabani(sql As String, ParamArray degerler As Object())
        ' Each call gets a fresh file named by a new Guid, so no test sees another test's rows.
        Dim baglanti = "Data Source=" & Path.Combine(Path.GetTempPath(), $"efaturautil-{Guid.NewGuid()}.db")
        ' Repoints the process-wide DataLayer before Belge is built. DataLayer opens a new
        ' connection for each query, so it reads what this setup commits.
        Utility.DataLayer.GetInstance.SetConnection(SqlServerStandInFactory.Instance, baglanti)
        ' A plain SqliteConnection sends its command text unchanged, without the EXEC and [dbo].
        ' rewriting, and RAKAMYAZIYA is not registered on it.
        Using con As New SqliteConnection(baglanti), cmd = con.CreateCommand()
            con.Open()
            ' The schema, the fis row and the test's SQL go as one multi-statement command, so
            ' each @pN is visible to every statement in the test's text.
            cmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")) &
                "INSERT INTO FIS (ID, FIS_TARIHI, CARI) VALUES (1, '2026-12-01 10:30:00', 100);" & sql
            For i = 0 To degerler.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, degerler(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Always builds fis 1 with the preset number SABIT. The BelgeNo test shows SABIT stays unless
    ''' the temporary number passes every check.
    ''' </summary>
    Private Shared Function Olustur(tip As Enumlar.BelgeOlusturmaTipi) As Belge
        Return New Belge(1, "SABIT", tip, New GondericiInfo())
    End Function

    ''' <summary>
    ''' Built under the Turkish culture, whose decimal separator is a comma, with kuruş in the payable amount.
    ''' </summary>
    <Theory>
    <InlineData(5, 81.5, "seksen bir lira elli kuruş")>
    <InlineData(0, 99.5, "doksan dokuz lira elli kuruş")>
    Public Sub Fatura_ToplamlarAlttipi5VeYaziyla(altTipi As Integer, odenecek As Decimal, yaziyla As String)
        ' The line sums equal the header totals (60+40=100, 3+2=5, 10.8+7.2=18, 5.1+3.4=8.5), so
        ' the checks pass. The expected amounts match 100-5-5=90 and 90+18=108. Alt tipi 0 expects
        ' GENELTOPLAM 99.5 as the payable amount, and alt tipi 5 expects 81.5.
        Veritabani("UPDATE FIS SET SATIR_TOPLAM=100, SATIR_ISKONTO_TOPLAM=5, FIS_ISKONTO_TOPLAM=5, KDV_TOPLAM=18,
                TEFKIFAT_TOPLAM=8.5, GENELTOPLAM=99.5, FIS_ALT_TIPI=@p0, E_FATURA_BELGE_NO_GEICICI='ABC2026000000123';
            INSERT INTO FIS_DETAY (FIS_ID, AD, TUTAR, TOPLAM_SATIR_ISKONTOSU, TOPLAM_KDV, TOPLAM_KDV_MATRAHI, TOPLAM_TEVKIF, KDV_TOPTAN) VALUES
                (1, 'Kalem', 60, 3, 10.8, 54, 5.1, 20), (1, 'Defter', 40, 2, 7.2, 36, 3.4, 20);" & Adresler, altTipi)
        ' CurrentCulture belongs to the thread, so Finally restores it even if the constructor
        ' throws. Otherwise later tests on this thread would run under tr-TR.
        Dim kultur = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("tr-TR")
        Dim belge As Belge
        Try
            belge = Olustur(Enumlar.BelgeOlusturmaTipi.Fatura)
        Finally
            Globalization.CultureInfo.CurrentCulture = kultur
        End Try
        ' The temporary number passes the checks, so it replaces SABIT.
        Assert.Equal("ABC2026000000123", belge.EBelgeNo)
        Assert.Equal(2, belge.Satirlar.Count)
        Assert.Equal({100D, 90D, 108D, 10D, odenecek}, {belge.LineExtensionAmount, belge.TaxExclusiveAmount, belge.TaxInclusiveAmount, belge.AllowanceTotalAmount, belge.PayableAmount})
        Assert.Equal(yaziyla, belge.Yaziyla)
        Assert.Equal({"Atatürk Cad. 1", "Ankara", "Çankaya", "06420"}, {belge.Alici.Adress, belge.Alici.Il, belge.Alici.Ilce, belge.Alici.PostaKodu})
    End Sub

    <Fact>
    Public Sub SetVergiler_KdvBirlesirOtvMatrahiTevkifatAyri()
        ' A and B share rate 20 and no exemption, so one Kdv gets 24+20=44 and 120+100=220, while
        ' C and D keep separate entries for codes 301 and 351. Only A has ÖTV, with matrah 100 and
        ' tutar 20. The two tevkifat lines stay apart (12 and 10) despite their shared code 601.
        ' The header totals match the line sums.
        Veritabani("UPDATE FIS SET SATIR_TOPLAM=400, KDV_TOPLAM=44, OTV_TOPLAM=20, TEFKIFAT_TOPLAM=22;
            INSERT INTO FIS_DETAY (FIS_ID, AD, TUTAR, TOPLAM_KDV, TOPLAM_KDV_MATRAHI, KDV_TOPTAN, MUHAFIYET_KODU, MUAFIYET_ACIKLAMA,
                TOPLAM_OTV, OTV_ORAN, STOK_OTV_LISTE_AD, STOK_OTV_LISTE_KOD, KDV_MATRAHINA_DAHILMI, TOPLAM_TEVKIF, TEVKIF, TEVKIFAT_KODU) VALUES
                (1, 'A', 100, 24, 120, 20, NULL, NULL, 20, 20, 'ÖTV I', '0071', 1, 12, 5, '601'),
                (1, 'B', 100, 20, 100, 20, NULL, NULL, 0, 0, NULL, NULL, 0, 10, 5, '601'),
                (1, 'C', 100, 0, 100, 0, 301, 'İstisna', 0, 0, NULL, NULL, 0, 0, 0, NULL),
                (1, 'D', 100, 0, 100, 0, 351, 'İstisna', 0, 0, NULL, NULL, 0, 0, 0, NULL);")
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Fatura)
        ' The merged 20% entry comes first; its empty code and description print as nothing
        ' between the bars.
        Assert.Equal({"20|||44|220", "0|301|İstisna|0|100", "0|351|İstisna|0|100"},
                     belge.Kdvler.Select(Function(k) $"{k.KdvOran}|{k.MuafiyetKodu}|{k.MuafiyetAciklama}|{k.Tutar}|{k.Matrah}"))
        Dim otv = Assert.Single(belge.Otvler)
        Assert.Equal({100D, 20D}, {otv.Matrah, otv.Tutar})
        Assert.Equal({12D, 10D}, belge.Tefkifatlar.Select(Function(t) t.TevkifTutar))
    End Sub

    ''' <summary>
    ''' Only the first two numbers replace SABIT. An earlier year, a digit in the prefix, fifteen
    ''' characters or an all-zero serial keep SABIT.
    ''' </summary>
    <Theory>
    <InlineData("ABC2026000000123", "ABC2026000000123")>
    <InlineData("ABC2025000000123", "ABC2025000000123")>
    <InlineData("ABC2024000000123", "SABIT")>
    <InlineData("1232026000000123", "SABIT")>
    <InlineData("ABC202600000012", "SABIT")>
    <InlineData("ABC2026000000000", "SABIT")>
    Public Sub BelgeNoKotrol_YalnizGecerliNumaraSabitinYerineGecer(gecici As String, beklenen As String)
        Veritabani("UPDATE FIS SET E_FATURA_BELGE_NO_GEICICI=@p0;", gecici)
        Assert.Equal(beklenen, Olustur(Enumlar.BelgeOlusturmaTipi.Fatura).EBelgeNo)
    End Sub

    ''' <summary>
    ''' One line with 10 in every amount, matched by the header values that each Reddet case sets.
    ''' </summary>
    Private Const BirerSatir As String = "INSERT INTO FIS_DETAY (FIS_ID, AD, TUTAR, TOPLAM_SATIR_ISKONTOSU, TOPLAM_OTV, TOPLAM_KDV, TOPLAM_TEVKIF) VALUES (1, 'A', 10, 10, 10, 10, 10);"

    <Theory>
    <InlineData("FIS_TARIHI='2999-01-01'", "Belge tarihi bugün'den büyük olamaz !!!")>
    <InlineData("SATIR_TOPLAM=10.02", "Satır toplamlarında hata var fişi kotrol ediniz")>
    <InlineData("SATIR_ISKONTO_TOPLAM=10.02", "Satır iskonto topmallarında hata var fişi kotrol ediniz")>
    <InlineData("OTV_TOPLAM=9.98", "Ötv topmallarında hata var fişi kotrol ediniz")>
    <InlineData("KDV_TOPLAM=10.02", "Kdv topmallarında hata var fişi kotrol ediniz")>
    <InlineData("TEFKIFAT_TOPLAM=10.02", "Tevkifat topmallarında hata var fişi kotrol ediniz")>
    Public Sub Reddet_IleriTarihVeTutmayanToplam(degisiklik As String, mesaj As String)
        ' The second UPDATE applies the single change after the matching values, so exactly one
        ' total is 0.02 off its line sum, or the date lies in the future.
        Veritabani(BirerSatir & "UPDATE FIS SET SATIR_TOPLAM=10, SATIR_ISKONTO_TOPLAM=10, OTV_TOPLAM=10, KDV_TOPLAM=10, TEFKIFAT_TOPLAM=10;
            UPDATE FIS SET " & degisiklik)
        ' Messages are compared verbatim with the constructor's text.
        Dim hata = Assert.Throws(Of Utility.UtilityException)(Sub() Olustur(Enumlar.BelgeOlusturmaTipi.Fatura))
        Assert.Equal(mesaj, hata.Message)
    End Sub

    <Fact>
    Public Sub BelgeDogrula_BirKurusFarkGecer()
        ' Each total off by 0.01 still passes. Together with the Reddet cases, this puts the
        ' accepted difference at 0.01 or more and below 0.02.
        Veritabani(BirerSatir & "UPDATE FIS SET SATIR_TOPLAM=10.01, SATIR_ISKONTO_TOPLAM=9.99, OTV_TOPLAM=10.01, KDV_TOPLAM=9.99, TEFKIFAT_TOPLAM=10.01;")
        Assert.Single(Olustur(Enumlar.BelgeOlusturmaTipi.Fatura).Satirlar)
    End Sub

    <Fact>
    Public Sub Uid_GuidOlmayanKodYeniGuidOlurVeSaklanir()
        ' A code that is not a Guid is replaced by a new Guid and written back to FIS. A second
        ' build reads that value back unchanged.
        Veritabani("UPDATE FIS SET E_FATURA_GIDIS_KODU_GECICI='GECICI-1';")
        Dim uid = Olustur(Enumlar.BelgeOlusturmaTipi.Fatura).Uid
        Assert.True(Guid.TryParse(uid, Nothing))
        Assert.Equal(uid, Utility.DataLayer.GetInstance.GetString("SELECT E_FATURA_GIDIS_KODU_GECICI FROM FIS WHERE ID=1").Value)
        Assert.Equal(uid, Olustur(Enumlar.BelgeOlusturmaTipi.Fatura).Uid)
    End Sub

    <Fact>
    Public Sub Adisyon_BosMusteriVarsayilanlariVeMasa()
        ' An empty name and a one-space tax number both get the defaults, so blank white space
        ' counts as empty.
        Veritabani("UPDATE FIS SET MUSTERI_AD='', VERGI_NUMARASI=' ', SATIR_TOPLAM=50, KDV_TOPLAM=5, GENELTOPLAM=55;
            INSERT INTO FIS_DETAY (FIS_ID, AD, TUTAR, TOPLAM_KDV, KDV_TOPTAN) VALUES (1, 'Pide', 50, 5, 10);
            INSERT INTO POS_MASA (FIS_ID, MASA_BOLUM) VALUES (1, 'Bahçe / Masa 5');")
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Adisyon)
        Assert.Equal({"Muhtelif Müşteri", "11111111111"}, {belge.MusteriAd, belge.VergiNumarasi})
        Assert.Equal(55D, belge.PayableAmount)
        ' A whole amount has no kuruş part, since RakamYaziya omits it when the remainder is 0.
        Assert.Equal("elli beş lira", belge.Yaziyla)
        Assert.Equal("Bahçe / Masa 5", belge.GetMasaName())
    End Sub

    <Fact>
    Public Sub Irsaliye_SoforPlakaSevkAdresiVeKargo()
        ' The padded name is trimmed and split at its last space into given name A B and surname
        ' C. GONDERIM_ADRESI 11 differs from CARI_ADRES 10, so the shipping address is row 11 with
        ' its address name. Carrier 200 has its own row.
        Veritabani(Adresler & "UPDATE FIS SET SEVK_PERSONEL_AD=' A B C ', SEVK_PERSONEL_TCKN='12345678901', SEVK_ARAC_PLAKA='06 ABC 123',
                SEVK_DORSE_PLAKA='06 DEF 456', CARI_ADRES=10, GONDERIM_ADRESI=11, KARGO_CARISI=200;
            INSERT INTO CARI_ADRES_W (ADRES_ID, CARI_ID, IL, ILCE, ULKE) VALUES (20, 200, 'İstanbul', 'Esenyurt', 'Türkiye');")
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Irsaliye)
        Assert.Equal({"A B", "C", "06 ABC 123", "06 DEF 456"}, {belge.SevkPersonelAdi, belge.SevkPersonelSoyadi, belge.SevkAracPlaka, belge.SevkDorsePlaka})
        Assert.False(belge.PersonIsEmpty())
        Assert.Equal({"Depo", "Sanayi Sit. 5", "Ankara", "Sincan", "06930"}, {belge.SevkAdressAd, belge.SevkAdress, belge.SevkIl, belge.SevkIlce, belge.SevkPostaKodu})
        Dim kargo = belge.GetKargoBilgileri()
        Assert.Equal({"İstanbul", "Esenyurt", "Türkiye"}, {kargo.Il, kargo.Ilce, kargo.Ulke})
    End Sub

    <Theory>
    <InlineData(10)>
    <InlineData(99)>
    Public Sub Irsaliye_AyniYaDaBulunmayanSevkAdresiAlicininAdresiOlur(gonderimAdresi As Integer)
        ' A shipping address equal to the buyer's, or one that does not exist, falls back to the
        ' buyer's address with an empty name. A one-word name fills both the given name and the
        ' surname, and PersonIsEmpty still reports True with no TCKN or plates set.
        Veritabani(Adresler & "UPDATE FIS SET SEVK_PERSONEL_AD='Ahmet', CARI_ADRES=10, GONDERIM_ADRESI=@p0;", gonderimAdresi)
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Irsaliye)
        Assert.Equal({"", "Atatürk Cad. 1", "Ankara", "Çankaya", "06420"}, {belge.SevkAdressAd, belge.SevkAdress, belge.SevkIl, belge.SevkIlce, belge.SevkPostaKodu})
        Assert.Equal({"Ahmet", "Ahmet"}, {belge.SevkPersonelAdi, belge.SevkPersonelSoyadi})
        Assert.True(belge.PersonIsEmpty())
    End Sub

    <Fact>
    Public Sub Mustahsil_OranVeTutarlarYuvarlanirToplamDenetlenmez()
        ' Rates and amounts come back rounded to two places, halves away from zero: 20.005 to
        ' 20.01, 0.125 to 0.13 and 1.245 to 1.25. The single line of 900 against a SATIR_TOPLAM of
        ' 1000 is not rejected. 1000 reads as bin lira, not bir bin.
        Veritabani("UPDATE FIS SET SATIR_TOPLAM=1000, GENELTOPLAM=1000, STOPAJ_ORAN=2, STOPAJ_TUTAR=20.005, BORSA_ORAN=0.2, BORSA_TUTAR=2,
                BAGKUR_ORAN=1, BAGKUR_TUTAR=10, MERA_ORAN=0.125, MERA_TUTAR=1.245;
            INSERT INTO FIS_DETAY (FIS_ID, AD, TUTAR) VALUES (1, 'Buğday', 900);")
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Mustahsil)
        Assert.Single(belge.Satirlar)
        Assert.Equal({2D, 20.01D, 0.2D, 2D, 1D, 10D, 0.13D, 1.25D},
                     {belge.StopajOran, belge.StopajTutar, belge.BorsaOran, belge.BorsaTutar, belge.BagkurOran, belge.BagkurTutar, belge.MeraOran, belge.MeraTutar})
        Assert.Equal("bin lira", belge.Yaziyla)
    End Sub

    <Theory>
    <InlineData("", "Esenyurt", "Türkiye", "{ IL }")>
    <InlineData("İstanbul", "", "Türkiye", "{ ILÇE }")>
    <InlineData("İstanbul", "Esenyurt", "", "{ ÜLKE }")>
    Public Sub GetKargoBilgileri_BosAlaniAdlandirir(il As String, ilce As String, ulke As String, alan As String)
        ' The Fatura builds without error; only GetKargoBilgileri throws, naming in braces the one
        ' empty field of carrier 200's address.
        Veritabani("UPDATE FIS SET KARGO_CARISI=200;
            INSERT INTO CARI_ADRES_W (ADRES_ID, CARI_ID, IL, ILCE, ULKE) VALUES (20, 200, @p0, @p1, @p2);", il, ilce, ulke)
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Fatura)
        Dim hata = Assert.Throws(Of Utility.UtilityException)(Function() belge.GetKargoBilgileri())
        Assert.Equal("Soför bilgileri VEYA Kargo carisinin bilgileri dolu olmalıdır " & alan, hata.Message)
    End Sub

    <Fact>
    Public Sub GetMuafiyetKoduOlmayanlar_SifirOranliKodsuzSatirlar()
        ' Only rows with rate 0 and no code are listed: A with NULL and D with code 0, not B with
        ' code 301 or C with rate 20. The expected text puts " , " before each name.
        Veritabani("INSERT INTO FIS_DETAY (FIS_ID, AD, KDV_TOPTAN, MUHAFIYET_KODU) VALUES (1, 'A', 0, NULL), (1, 'B', 0, 301), (1, 'C', 20, NULL), (1, 'D', 0, 0);")
        Assert.Equal(" , A , D", Olustur(Enumlar.BelgeOlusturmaTipi.Fatura).GetMuafiyetKoduOlmayanlar())
    End Sub

    <Fact>
    Public Sub YaziciTarihMetinleri()
        ' The printer strings give year-month-day dates and an hour:minute:second time taken from
        ' FIS_TARIHI.
        Veritabani("UPDATE FIS SET VADE='2026-12-31', GONDERIM_TARIHI='2026-12-02', ODEMEMNIN_YAPILDIGI_TARIH='2026-12-03',
            SGK_DONEM_BASLANGIC='2026-11-01', SGK_DONEM_BITIS='2026-11-30';")
        Dim belge = Olustur(Enumlar.BelgeOlusturmaTipi.Fatura)
        Assert.Equal({"2026-12-01", "10:30:00", "2026-12-31", "2026-12-02", "2026-12-03", "2026-11-01", "2026-11-30"},
                     {belge.GetDateString(), belge.GetTimeString(), belge.GetVadeDateString(), belge.GetDateGonderimString(), belge.GetDateOdemeString(), belge.SgkDonemBaslangicGet(), belge.SgkDonemBitisGet()})
    End Sub

    <Theory>
    <InlineData(10, Enumlar.BelgeBasımTipi.TevkifatKesiliyor)>
    <InlineData(7, Enumlar.BelgeBasımTipi.Default)>
    Public Sub FisBasimTipi_ListelenenVeListelenmeyenKod(kod As Integer, beklenen As Enumlar.BelgeBasımTipi)
        ' The code is not cast to the enum: 10 gives TevkifatKesiliyor, whose value is 6, and 7
        ' gives Default, not MamulMadde.
        Veritabani("UPDATE FIS SET FIS_BASIM_TIPI=@p0;", kod)
        Assert.Equal(beklenen, Olustur(Enumlar.BelgeOlusturmaTipi.Fatura).FisBasimTipi)
    End Sub
End Class
