' The library's start: does the calling program's part. Arguments: the SQLite database file, the
' fis id, the document type (Fatura, Adisyon, Irsaliye or Mustahsil) and the preset document number.
Module Program
    ''' <summary>
    ''' Exits with 0 after printing the document and 1 when building or reading it throws
    ''' Utility.UtilityException. The Enum.Parse of args(2) runs before the Try, so an unknown type
    ''' name ends Main with an exception instead of 1. A non-numeric fis id fails in CLng with an
    ''' exception the Catch does not take.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' Must run before the Belge is built, since DataLayer opens every connection from this
        ' factory and string and its first query fails without them. args(0) is the SQLite file
        ' path.
        Utility.DataLayer.GetInstance.SetConnection(SqlServerStandInFactory.Instance, "Data Source=" & args(0))
        Dim tip = [Enum].Parse(Of Enumlar.BelgeOlusturmaTipi)(args(2))
        Try
            ' All reading and checking happens here. The tests show the constructor rejecting a
            ' future document date, and header totals that differ from the line sums by more than
            ' a kuruş.
            Dim belge As New Belge(CLng(args(1)), args(3), tip, New GondericiInfo())
            Console.WriteLine($"EBelgeNo: {belge.EBelgeNo}, Uid: {belge.Uid}")
            Console.WriteLine($"Müşteri: {belge.MusteriAd}, vergi no: {belge.VergiNumarasi}")
            Console.WriteLine($"LineExtension {belge.LineExtensionAmount}, TaxExclusive {belge.TaxExclusiveAmount}, TaxInclusive {belge.TaxInclusiveAmount}, Allowance {belge.AllowanceTotalAmount}, Charge {belge.ChargeTotalAmount}, PayableRounding {belge.PayableRoundingAmount}, Payable {belge.PayableAmount}")
            Console.WriteLine($"Yazıyla: {belge.Yaziyla}")
            For Each kdv In belge.Kdvler
                Console.WriteLine($"KDV %{kdv.KdvOran} muafiyet '{kdv.MuafiyetKodu}' '{kdv.MuafiyetAciklama}': matrah {kdv.Matrah}, tutar {kdv.Tutar}")
            Next
            For Each otv In belge.Otvler
                Console.WriteLine($"ÖTV {otv.Kod} {otv.Ad} %{otv.Oran}: matrah {otv.Matrah}, tutar {otv.Tutar}")
            Next
            For Each tevkif In belge.Tefkifatlar
                Console.WriteLine($"Tevkifat {tevkif.Kod} {tevkif.Ad} {tevkif.Oran}: KDV {tevkif.KdvTutar}, tevkif {tevkif.TevkifTutar}")
            Next
            Console.WriteLine($"FisBasimTipi: {belge.FisBasimTipi}")
            Console.WriteLine($"Tarih {belge.GetDateString()} {belge.GetTimeString()}, vade {belge.GetVadeDateString()}, gönderim {belge.GetDateGonderimString()}, ödeme {belge.GetDateOdemeString()}, SGK dönemi {belge.SgkDonemBaslangicGet()} - {belge.SgkDonemBitisGet()}")
            Console.WriteLine($"Muafiyet kodu olmayanlar: '{belge.GetMuafiyetKoduOlmayanlar()}'")
            ' Only the chosen type's extra fields are printed; Fatura adds nothing here.
            Select Case tip
                Case Enumlar.BelgeOlusturmaTipi.Irsaliye
                    Console.WriteLine($"Şoför: '{belge.SevkPersonelAdi}' '{belge.SevkPersonelSoyadi}' TCKN {belge.SevkPersonelTckn}, PersonIsEmpty {belge.PersonIsEmpty()}, plaka {belge.SevkAracPlaka}, dorse {belge.SevkDorsePlaka}")
                    Console.WriteLine($"Sevk adresi: '{belge.SevkAdressAd}' {belge.SevkAdress}, {belge.SevkIlce}/{belge.SevkIl} {belge.SevkPostaKodu}")
                    ' Throws UtilityException naming the empty field when the carrier's city,
                    ' district or country is blank, and the Catch reports it.
                    Dim kargo = belge.GetKargoBilgileri()
                    Console.WriteLine($"Kargo: {kargo.Ilce}/{kargo.Il}, {kargo.Ulke}")
                Case Enumlar.BelgeOlusturmaTipi.Adisyon
                    Console.WriteLine($"Masa: {belge.GetMasaName()}")
                Case Enumlar.BelgeOlusturmaTipi.Mustahsil
                    Console.WriteLine($"Stopaj %{belge.StopajOran} {belge.StopajTutar}, borsa %{belge.BorsaOran} {belge.BorsaTutar}, bağkur %{belge.BagkurOran} {belge.BagkurTutar}, mera %{belge.MeraOran} {belge.MeraTutar}")
            End Select
            Return 0
        Catch ex As Utility.UtilityException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
