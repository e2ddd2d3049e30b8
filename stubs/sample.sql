-- Sample rows for the stand-in database (schema.sql): one fis of each document type.
INSERT INTO CARI_ADRES_W (ADRES_ID, CARI_ID, ADRESADI, ADRES, IL, ILCE, POSTA_KODU, ULKE) VALUES
    (10, 100, 'Merkez', 'Atatürk Cad. No 1', 'Ankara', 'Çankaya', '06420', 'Türkiye'),
    (11, 100, 'Depo', 'Sanayi Sitesi 5. Sok.', 'Ankara', 'Sincan', '06930', 'Türkiye'),
    (20, 200, 'Kargo', 'Lojistik Cad. No 3', 'İstanbul', 'Esenyurt', '34510', 'Türkiye');

INSERT INTO FIS (ID, FIS_TARIHI, VADE, CARI, CARI_ADRES, GONDERIM_ADRESI, KARGO_CARISI, MUSTERI_AD, VERGI_NUMARASI, FIS_BASIM_TIPI, FIS_ALT_TIPI,
    SATIR_TOPLAM, SATIR_ISKONTO_TOPLAM, FIS_ISKONTO_TOPLAM, KDV_TOPLAM, OTV_TOPLAM, TEFKIFAT_TOPLAM, GENELTOPLAM, E_FATURA_BELGE_NO_GEICICI,
    SEVK_PERSONEL_AD, SEVK_PERSONEL_TCKN, SEVK_ARAC_PLAKA, SEVK_DORSE_PLAKA,
    STOPAJ_ORAN, STOPAJ_TUTAR, BORSA_ORAN, BORSA_TUTAR, BAGKUR_ORAN, BAGKUR_TUTAR, MERA_ORAN, MERA_TUTAR) VALUES
    (1, '2026-12-01 10:30:00', '2026-12-31', 100, 10, 10, NULL, 'Örnek Ticaret A&Ş', '1234567890', 0, 0,
     100, 5, 5, 18, 0, 0, 108, 'ABC2026000000123', NULL, NULL, NULL, NULL, 0, 0, 0, 0, 0, 0, 0, 0),
    (2, '2026-12-02 20:15:00', '2026-12-02', 0, 0, 0, NULL, '', '', 0, 0,
     50, 0, 0, 5, 0, 0, 55, '', NULL, NULL, NULL, NULL, 0, 0, 0, 0, 0, 0, 0, 0),
    (3, '2026-12-03 08:00:00', '2026-12-03', 100, 10, 11, 200, 'Örnek Ticaret A&Ş', '1234567890', 0, 0,
     100, 0, 0, 20, 0, 0, 120, '', 'Ali Veli Yılmaz', '12345678901', '06 ABC 123', '06 DEF 456', 0, 0, 0, 0, 0, 0, 0, 0),
    (4, '2026-12-04 14:00:00', '2026-12-04', 300, 0, 0, NULL, 'Çiftçi Mehmet Kaya', '98765432109', 0, 0,
     1000, 0, 0, 0, 0, 0, 1000, '', NULL, NULL, NULL, NULL, 2, 20, 0.2, 2, 1, 10, 0.125, 1.25);

INSERT INTO FIS_DETAY (FIS_ID, AD, TUTAR, TOPLAM_SATIR_ISKONTOSU, TOPLAM_KDV, TOPLAM_KDV_MATRAHI, TOPLAM_OTV, TOPLAM_TEVKIF, KDV_TOPTAN, MUHAFIYET_KODU) VALUES
    (1, 'Kalem', 60, 3, 10.8, 54, 0, 0, 20, NULL),
    (1, 'Defter', 40, 2, 7.2, 36, 0, 0, 20, NULL),
    (2, 'Çorba', 20, 0, 2, 20, 0, 0, 10, NULL),
    (2, 'Pide', 30, 0, 3, 30, 0, 0, 10, NULL),
    (3, 'Koli', 100, 0, 20, 100, 0, 0, 20, NULL),
    (4, 'Buğday', 1000, 0, 0, 1000, 0, 0, 0, NULL);

INSERT INTO POS_MASA (FIS_ID, MASA_BOLUM) VALUES (2, 'Bahçe / Masa 5');
