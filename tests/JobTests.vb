Imports System.IO
Imports System.IO.Compression
Imports Xunit

' Every test uses the same drive folder, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job of VtaWeb, then the rules each job rests on, run through the program as
''' vtaweb.sh starts it.
''' </summary>
Public Class JobTests
    Private Shared ReadOnly strToday As String = Date.Today.ToString("yyyyMMdd")

    ''' <summary>
    ''' Ticket "0012" (folio 000042): a PLU item, a code item (G) and cash with change. Ticket "01A3"
    ''' (folio 002283): a decimal quantity at a tax table RfcIvas lacks, a voided line, a 94 discount,
    ''' a promotion and a card payment.
    ''' </summary>
    Private Shared Sub TwoTickets()
        Dim strDate As String = Date.Today.ToString("MMddyy")
        Drive.Order(
            Drive.Rec(1, "0001", 9, "0", 10, strDate, 46, "  116.00", 54, "   16.00", 70, "   30.00", 95, "0012", 111, "1"),
            Drive.Rec(1, "0002", 9, "1", 29, "2", 31, "00012", 46, "REFRESCO", 70, "   58.00", 78, "1", 117, "00001"),
            Drive.Rec(1, "0003", 9, "1", 29, "1", 31, "00000", 37, "GALLETAS", 49, "750100000001", 70, "   58.00", 78, "1", 80, "G", 117, "00001"),
            Drive.Rec(1, "0004", 9, "1", 31, "91001", 37, "EFECTIVO", 70, "  146.00", 117, "00001"),
            Drive.Rec(1, "0005", 9, "0", 10, strDate, 46, "  116.00", 54, "   16.00", 95, "01A3", 111, "2"),
            Drive.Rec(1, "0006", 9, "1", 31, "00013", 46, "LECHE", 61, "    1.50", 70, "  116.00", 78, "3", 117, "00005"),
            Drive.Rec(1, "0007", 9, "1", 29, "1", 30, "V", 31, "00014", 46, "PAN", 70, "   20.00", 78, "1", 117, "00005"),
            Drive.Rec(1, "0008", 9, "1", 31, "94001", 37, "DESCUENT", 70, "   11.60", 117, "00005"),
            Drive.Rec(1, "0009", 9, "1", 31, "95001", 37, "PROMO", 62, "    5.00", 117, "00005"),
            Drive.Rec(1, "0010", 9, "1", 31, "92001", 37, "TARJETA", 70, "  104.40", 117, "00005"))
    End Sub

    ' Setup and error log.

    <Fact>
    Public Sub MissingServidorTxtIsLoggedAndPosIsMade()
        Dim drvTest As New Drive(bolServidor:=False)
        Assert.Equal(0, drvTest.Run())
        Assert.Equal("VtaWeb: No existe el archivo c:\SierraDocs\Servidor.txt" & vbCrLf, Drive.ErrorLog())
        Assert.True(Directory.Exists(Drive.Root & "/Pos"))
    End Sub

    <Fact>
    Public Sub MissingDatabaseLeavesOnlyTheLatestMessage()
        Dim drvTest As New Drive()
        drvTest.Run()
        Assert.Equal("VtaWeb: No hay conexión a BDWeb. " & vbCrLf, Drive.ErrorLog())
        Drive.Create(Drive.Web, "BDWeb.sql")
        drvTest.Run()
        Assert.Equal("VtaWeb: No hay conexión a BDRfc. " & vbCrLf, Drive.ErrorLog())
    End Sub

    ' Purge.

    <Fact>
    Public Sub PurgeDeletesRowsOlderThanWebPrmDays()
        Dim drvTest As New Drive()
        drvTest.MakeDatabases()
        For Each strTable As String In {"WebCta", "WebCdx", "WebPro", "WebDsc", "WebPag"}
            Drive.Sql(Drive.Web, $"INSERT INTO {strTable} ({strTable}_Fol, {strTable}_Fec) VALUES ('OLD', @p0), ('NEW', @p1)",
                      Date.Today.AddDays(-31).ToString("yyyyMMdd"), Date.Today.AddDays(-29).ToString("yyyyMMdd"))
        Next
        Drive.Order()
        drvTest.Run()
        For Each strTable As String In {"WebCta", "WebCdx", "WebPro", "WebDsc", "WebPag"}
            Assert.Equal({"NEW"}, Drive.Rows(strTable, strTable & "_Fol"))
        Next
    End Sub

    ' The day's file, copied from the register's share; a second run adds nothing twice.
    ' Folios in base 40, the decimal quantity, the name rules and the 16% of a missing RfcIvas row.

    <Fact>
    Public Sub FileLoadWritesTicketsAndLinesOnce()
        Dim drvTest As New Drive()
        drvTest.MakeDatabases()
        TwoTickets()
        For intRun As Integer = 1 To 2
            Assert.Equal(0, drvTest.Run())
            Assert.Equal({$"00001|000042|{strToday}|30|1", $"00005|002283|{strToday}|0|2"},
                         Drive.Rows("WebCta", "WebCta_Ptr, WebCta_Fol, WebCta_Fec, WebCta_Cam, WebCta_Loc"))
            Assert.Equal({"000042|00002|00001|00012|REFRESCO  00012|2|29|PZA||1|50202300|H87|1|16|Bebidas|Pieza|",
                          "000042|00003|00001|00000|GALLETAS  750100000001|1|58|PZA|*|0|50181900|XBX|1|16|Galletas|Caja|750100000001",
                          "002283|00006|00005|00013|LECHE  00013|1.5|77.3333|PZA||1|||3|16|||"},
                         Drive.Rows("WebCdx", "WebCdx_Fol, WebCdx_Reg, WebCdx_Ptr, WebCdx_Plu, WebCdx_Nol, WebCdx_Can, WebCdx_Uni, WebCdx_Med, " &
                                    "WebCdx_Car, WebCdx_StaSku, WebCdx_CveSat, WebCdx_UniSat, WebCdx_TabIva, WebCdx_PorIva, WebCdx_CveSatDes, WebCdx_UniSatDes, WebCdx_Sku"))
            Assert.Equal({$"000042|00004|00001|{strToday}|91001|EFECTIVO|146|01", $"002283|00010|00005|{strToday}|92001|TARJETA|104.4|04"},
                         Drive.Rows("WebPag", "WebPag_Fol, WebPag_Reg, WebPag_Ptr, WebPag_Fec, WebPag_Plu, WebPag_Nol, WebPag_Imp, WebPag_MetPag"))
            Assert.Equal({$"002283|00008|00005|{strToday}|94001|DESCUENT|11.6"},
                         Drive.Rows("WebDsc", "WebDsc_Fol, WebDsc_Reg, WebDsc_Ptr, WebDsc_Fec, WebDsc_Plu, WebDsc_Nol, WebDsc_Imp"))
            Assert.Equal({$"002283|00009|00005|{strToday}|95001|PROMO|5"},
                         Drive.Rows("WebPro", "WebPro_Fol, WebPro_Reg, WebPro_Ptr, WebPro_Fec, WebPro_Plu, WebPro_Nol, WebPro_Imp"))
            If intRun = 2 Then
                ' A statement that fails is logged: here the payments that WebPag's key refuses.
                Assert.StartsWith("VtaWeb: SQLite Error 19: 'UNIQUE constraint failed: WebPag.", Drive.ErrorLog())
            End If
        Next
    End Sub

    <Fact>
    Public Sub Flag13TakesIvaFromTheWebPrmRate()
        Dim drvTest As New Drive()
        drvTest.MakeDatabases("13")
        Drive.Sql(Drive.Web, "UPDATE WebPrm SET WebPrm_IvaInc = '0', WebPrm_PorIva = 8")
        Drive.Order(Drive.Rec(1, "0001", 9, "0", 10, Date.Today.ToString("MMddyy"), 46, "  100.00", 54, "   99.00", 95, "0001"))
        drvTest.Run()
        Assert.Equal({"000001|8|108"}, Drive.Rows("WebCta", "WebCta_Fol, WebCta_Iva, WebCta_Tot"))
    End Sub

    ' Yesterday's backup.

    <Fact>
    Public Sub BackupLoadReplacesYesterdayAndCleansUp()
        Dim drvTest As New Drive()
        drvTest.MakeDatabases("53")
        Dim datYesterday As Date = Date.Today.AddDays(-1)
        Dim strDay As String = datYesterday.ToString("yyyyMMdd")
        Drive.Sql(Drive.Web, "INSERT INTO WebCta (WebCta_Fol, WebCta_Fec, WebCta_Sta) VALUES ('999999', @p0, '1'), ('888888', @p1, '1')", strDay, strToday)
        Dim strBackup As String = Path.Combine(Path.GetTempPath(), "BK" & strDay)
        If Directory.Exists(strBackup) Then Directory.Delete(strBackup, True)
        Directory.CreateDirectory(strBackup & "/BdPdv")
        Dim strData As String = $"{strBackup}/BdPdv/BDPdv{strDay}_Data.mdf"
        Drive.Create(strData, "BDPdv.sql")
        Drive.Sql(strData, "INSERT INTO PdvCta VALUES (7, 50, @p0, 100, 10, 16, 0, 20, '1');
            INSERT INTO PdvPag VALUES (7, '000050', @p0, '91001', 'EFECTIVO', 126, 0, 8), (7, '000050', @p0, '94001', 'DESC', 11.6, 0, 9),
                (7, '000050', @p0, '92001', 'TARJETA', 10, 3, 10);
            INSERT INTO PdvCdx VALUES (7, '000050', @p0, '00012', 'REFRESCO', 2, 58, 11, '1', '')", strDay)
        File.WriteAllText($"{strBackup}/BdPdv/BDPdv{strDay}_Log.ldf", "")
        Dim strFolder As String = $"{Drive.Root}/TrfRfc/C:/SierraBDBak/Pdv/{datYesterday.Year}"
        Directory.CreateDirectory(strFolder)
        ZipFile.CreateFromDirectory(strBackup, $"{strFolder}/BK{strDay}.zip")

        Assert.Equal(0, drvTest.Run())
        Assert.Equal({$"00007|000050|{strDay}|100|20|1|1", $"|888888|{strToday}||||1"},
                     Drive.Rows("WebCta", "WebCta_Ptr, WebCta_Fol, WebCta_Fec, WebCta_Sub2, WebCta_Cam, WebCta_Loc, WebCta_Sta"))
        Assert.Equal({"000050|00008|91001|126|01", "000050|00010|92001|10|04"}, Drive.Rows("WebPag", "WebPag_Fol, WebPag_Reg, WebPag_Plu, WebPag_Imp, WebPag_MetPag"))
        Assert.Equal({"000050|00009|94001|11.6"}, Drive.Rows("WebDsc", "WebDsc_Fol, WebDsc_Reg, WebDsc_Plu, WebDsc_Imp"))
        Assert.Equal({"000050|00010|92001|3"}, Drive.Rows("WebPro", "WebPro_Fol, WebPro_Reg, WebPro_Plu, WebPro_Imp"))
        Assert.Equal({$"000050|00011|{strDay}|00012|REFRESCO|2|58|Bebidas|1"},
                     Drive.Rows("WebCdx", "WebCdx_Fol, WebCdx_Reg, WebCdx_Fec, WebCdx_Plu, WebCdx_Nol, WebCdx_Can, WebCdx_Uni, WebCdx_CveSatDes, WebCdx_Sta"))
        Assert.False(Directory.Exists(Drive.Root & "/TrfRfc/BdPdv"))
        Assert.False(File.Exists($"{Drive.Root}/TrfRfc/BK{strDay}.zip"))
    End Sub

    ' Recompute, with tax-included prices ("1") and without ("0").

    <Theory>
    <InlineData("1", "000042|100|0|100|16|116|0|116|116|0|01|1,002283|100|10|90|14.4|104.4|5|109.4|116|11.6|04|1",
                "000042|00002|25|25|0|1,000042|00003|50|50|0|1,002283|00006|66.6666|60|10|1")>
    <InlineData("0", "000042|116|0|116|16|132|0|132|116|0|01|1,002283|116|11.6|104.4|16|120.4|5|125.4|116|11.6|04|1",
                "000042|00002|29|29|0|1,000042|00003|58|58|0|1,002283|00006|77.3333|69.6|11.6|1")>
    Public Sub RecomputeTotalsAndLinePrices(ByVal strIvaInc As String, ByVal strTotals As String, ByVal strLines As String)
        Dim drvTest As New Drive()
        drvTest.MakeDatabases()
        Drive.Sql(Drive.Web, "UPDATE WebPrm SET WebPrm_IvaInc = @p0", strIvaInc)
        TwoTickets()
        drvTest.Run()
        Assert.Equal(strTotals.Split(","c), Drive.Rows("WebCta", "WebCta_Fol, WebCta_Sub, WebCta_Dsc, WebCta_Net, WebCta_Iva, WebCta_Tot, " &
                                                        "WebCta_Pro, WebCta_Bru, WebCta_Sub2, WebCta_Dsc2, WebCta_MetPag, WebCta_Sta"))
        Assert.Equal(strLines.Split(","c), Drive.Rows("WebCdx", "WebCdx_Fol, WebCdx_Reg, WebCdx_Uni2, WebCdx_UniNet, WebCdx_Dsc2, WebCdx_Sta"))
    End Sub

    ''' <summary>
    ''' Cash 40 and 20 with change 15 count 75, between the card's 70 and the voucher's 80.
    ''' </summary>
    <Fact>
    Public Sub MethodsGoLargestFirstWithTheChangeCountedOnce()
        Dim drvTest As New Drive()
        drvTest.MakeDatabases()
        Drive.Order(
            Drive.Rec(1, "0001", 9, "0", 10, Date.Today.ToString("MMddyy"), 46, "  175.00", 70, "   15.00", 95, "0001"),
            Drive.Rec(1, "0002", 9, "1", 31, "91001", 70, "   40.00", 117, "00001"),
            Drive.Rec(1, "0003", 9, "1", 31, "92001", 70, "   70.00", 117, "00001"),
            Drive.Rec(1, "0004", 9, "1", 31, "91001", 70, "   20.00", 117, "00001"),
            Drive.Rec(1, "0005", 9, "1", 31, "93001", 70, "   80.00", 117, "00001"))
        drvTest.Run()
        Assert.Equal({"05,01,04"}, Drive.Rows("WebCta", "WebCta_MetPag"))
    End Sub
End Class
