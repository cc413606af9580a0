Imports System.IO

Namespace Finance

    ''' <summary>B4 (HMRC monthly exchange rates), B5 (HMRC VAT obligations) and B7 (EPOS import) of InsightBatchProcess.</summary>
    <Collection("Batch")>
    Public Class FinanceBatchTests

        <Fact>
        Public Sub B4_MonthlyRates_StoredForEachCurrencyInUse()
            Dim months = {-1, 0, 1}.Select(Function(m) New Date(Today.Year, Today.Month, 1).AddMonths(m)).ToArray()
            For i = 0 To 2
                MtdTests.Post("_admin/exrates/" & months(i).ToString("MMyy"), "[{""countryName"":""Eurozone"",""countryCode"":""EU"",""currencyName"":""Euro"",""currencyCode"":""EUR"",""rateNew"":""1.1" & i & """}," &
                    "{""countryName"":""USA"",""countryCode"":""US"",""currencyName"":""Dollar"",""currencyCode"":""USD"",""rateNew"":""1.3" & i & """}]")
            Next
            Dim saved = Environment.GetEnvironmentVariable("http_proxy")
            Const Clear As String = "DELETE FROM tblExchangeRate WHERE BaseISOCurrencyCode = 'GBP' AND ISOCurrencyCode IN ('EUR', 'USD') AND EffectiveDate BETWEEN @p0 AND @p1"
            Sql(Clear, months(0), months(2))
            Environment.SetEnvironmentVariable("http_proxy", MtdTests.Url.TrimEnd("/"c))
            Try
                Assert.Contains("Process Completed", Run())
                For i = 0 To 2
                    Assert.Equal(1.1D + i / 100D, CDec(Sql("SELECT Rate FROM tblExchangeRate WHERE BaseISOCurrencyCode = 'GBP' AND ISOCurrencyCode = 'EUR' AND EffectiveDate = @p0", months(i))))
                    Assert.Equal(1.3D + i / 100D, CDec(Sql("SELECT Rate FROM tblExchangeRate WHERE BaseISOCurrencyCode = 'GBP' AND ISOCurrencyCode = 'USD' AND EffectiveDate = @p0", months(i))))
                Next
            Finally
                Environment.SetEnvironmentVariable("http_proxy", saved)
                Sql(Clear, months(0), months(2))
            End Try
        End Sub

        <Fact>
        Public Sub B5_ExpiredToken_IsRefreshedSavedAndOpenObligationsBecomeTasks()
            Dim client = NorteVo.TDES.DecryptString(CStr(Sql("SELECT CharValue FROM tblParameters WHERE Code = 10081 AND ID = 'CLIENT'")))
            Dim secret = NorteVo.TDES.DecryptString(CStr(Sql("SELECT TextValue FROM tblParameters WHERE Code = 10081 AND ID = 'CLIENT'")))
            Dim token = MtdTests.UserToken(client, secret)
            Sql("INSERT INTO tblParameters (Code, ID, TextValue) VALUES (10081, 'TOKEN', @p0)", NorteVo.TDES.EncryptString(token.access_token) & "::" & NorteVo.TDES.EncryptString(token.refresh_token))
            MtdTests.Post("_admin/oauth/expire?access_token=" & token.access_token, "")
            Dim started = DateTime.Now.AddSeconds(-1)
            Try
                Assert.Contains("Process Completed", Run())
                Dim stored = CStr(Sql("SELECT TextValue FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'"))
                Assert.NotEqual(token.access_token, NorteVo.TDES.DecryptString(stored.Substring(0, stored.IndexOf("::"))))
                Dim due = Sql("SELECT DATE_FORMAT(MIN(DueDate), '%Y-%m-%d') FROM tblTask WHERE Type = 'M' AND Status = 'A' AND Task LIKE 'VAT Return for the period%'")
                Assert.Equal("2019-08-06", due)
                Dim mail = New DirectoryInfo(BatchRun.MailFolder).GetFiles("*.eml").Where(Function(f) f.LastWriteTime >= started).Select(Function(f) File.ReadAllText(f.FullName))
                Assert.Contains(mail, Function(m) m.Contains("VAT Return for the period"))
            Finally
                Sql("DELETE FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'")
                Sql("DELETE FROM tblTask WHERE Type = 'M' AND Status = 'A' AND (Task LIKE 'VAT Return for the period%' OR Task LIKE 'Unable to Check VAT Status%')")
            End Try
        End Sub

        <Fact>
        Public Sub B7_ITSTakings_ImportedAsMemoEntriesAndASalesIncome()
            Dim day = If(Now.Hour < 16, Today.AddDays(-1), Today)
            Dim address = "Branch1-" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim epos = BatchRun.Conn.Replace("Database=Insight;", "Database=InsightEPOS;")
            Dim auto = Sql("SELECT SettingValue FROM tblSettings WHERE SettingName = 'AutoImportEPOSData'")
            Dim till = Sql("SELECT CONCAT(SettingValue, '|', IFNULL(SecondaryValue, '')) FROM tblSettings WHERE SettingName = 'ImportTillData'").ToString().Split("|"c)
            Const ClearMemo As String = "DELETE FROM tblMemoEntry WHERE BranchID = 1 AND EntryDate = @p0 AND TypeOfEntry IN ('Cheque', 'Account', 'Coupon', 'CashSale', 'CardSale', 'AccPymtRcd', 'NetSales')"
            Const ClearIncome As String = "DELETE FROM tblIncome WHERE BranchID = 1 AND Ref = 'Imported from EPOS' AND CAST(InvoiceDate AS DATE) = @p0"
            Sql(ClearMemo, day) : Sql(ClearIncome, day)
            Sql("UPDATE tblSettings SET SettingValue = 'TRUE' WHERE SettingName = 'AutoImportEPOSData'")
            Sql("UPDATE tblSettings SET SettingValue = 'TRUE', SecondaryValue = 'ITS' WHERE SettingName = 'ImportTillData'")
            Sql("INSERT INTO tblParameters (Code, ID, SubID, CharValue, IntValue, TextValue) VALUES (10090, 'ConnectionString', 'ITS', @p0, 1, @p1)", address, epos)
            Sql("INSERT INTO InsightEPOS.ZReads (BranchAddress, ZReadDate, Cheques, Accounts, Vouchers, Cash, Cards, AccountPayments, NetSales, ZReadTotal) VALUES (@p0, @p1, 11, 12, 13, 14, 15, 16, 100, 120)", address, day.AddHours(10))
            Sql("INSERT INTO InsightEPOS.DeptSales (BranchAddress, SaleDate, DeptName, GrossAmount, VATAmount, NetAmount) VALUES (@p0, @p1, 'Shop', 120, 20, 100)", address, day.AddHours(11))
            Try
                Assert.Contains("Importing EPOS Data from ITS", Run())
                Assert.Equal(11D, CDec(Sql("SELECT GrossAmount FROM tblMemoEntry WHERE BranchID = 1 AND TypeOfEntry = 'Cheque' AND EntryDate = @p0", day)))
                Assert.Equal(16D, CDec(Sql("SELECT GrossAmount FROM tblMemoEntry WHERE BranchID = 1 AND TypeOfEntry = 'AccPymtRcd' AND EntryDate = @p0", day)))
                Assert.Equal(100D, CDec(Sql("SELECT NetAmount FROM tblMemoEntry WHERE BranchID = 1 AND TypeOfEntry = 'NetSales' AND EntryDate = @p0", day)))
                Assert.Equal("100.0000/20.0000/120.0000", Sql("SELECT CONCAT_WS('/', ValueNet, ValueVAT, ValueGross) FROM tblIncome WHERE BranchID = 1 AND Ref = 'Imported from EPOS' AND CAST(InvoiceDate AS DATE) = @p0", day))
            Finally
                Sql("UPDATE tblSettings SET SettingValue = @p0 WHERE SettingName = 'AutoImportEPOSData'", auto)
                Sql("UPDATE tblSettings SET SettingValue = @p0, SecondaryValue = NULLIF(@p1, '') WHERE SettingName = 'ImportTillData'", till(0), till(1))
                Sql("DELETE FROM tblParameters WHERE Code = 10090 AND CharValue = @p0", address)
                Sql("DELETE FROM InsightEPOS.ZReads WHERE BranchAddress = @p0", address)
                Sql("DELETE FROM InsightEPOS.DeptSales WHERE BranchAddress = @p0", address)
                Sql(ClearMemo, day) : Sql(ClearIncome, day)
            End Try
        End Sub

    End Class

End Namespace
