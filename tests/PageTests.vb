Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Xunit

' Drives the page that run-tests serves at SITE_URL, against a database that these tests make in SITE_DIR.
Public Class PageTests
    ''' <summary>
    ''' Page paths are appended straight to it, so it must end with a slash.
    ''' </summary>
    Shared ReadOnly SiteUrl As String = Environment.GetEnvironmentVariable("SITE_URL")
    Shared ReadOnly SiteDir As String = Environment.GetEnvironmentVariable("SITE_DIR")
    ''' <summary>
    ''' Rebuilt once per run by the shared constructor and shared by all tests.
    ''' </summary>
    Shared ReadOnly Database As String = Path.Combine(SiteDir, "App_Data", "opprescriptions.db")

    ' Frequencies: 1 BD and 2 OD have times, 3 SOS and 4 HS have none.
    ' P1: BD, OD, SOS and a medicine on BD and OD. P2: HS, SOS and a medicine on BD and HS. P3: nothing.
    ' P4: a medicine whose time can't be read. P5: a BD medicine on two lines and an external medicine on BD and OD.
    Const Rows As String = "
INSERT INTO Frequency VALUES (1, 'BD'), (2, 'OD'), (3, 'SOS'), (4, 'HS');
INSERT INTO FrequencyTime VALUES (1, 'Night', '08:00 PM'), (1, 'Morning', '08:00 AM'), (2, 'Morning', '09:00 AM');
INSERT INTO OPPrescription VALUES (1, 'P1', 'D1', '2026-12-01'), (2, 'P2', 'D1', '2026-12-01'), (4, 'P4', 'D1', '2026-12-01'), (5, 'P5', 'D1', '2026-12-01');
INSERT INTO OPPrescriptionLine (ItemSlno, opn_key, ItemCode, MedicineName, FrequencyCode, Time) VALUES
    (1, 1, 'M1', 'Dolo', 1, '08:00 AM'), (2, 1, 'M2', 'Pan', 2, '09:00 AM'), (3, 1, 'M3', 'Brufen', 3, '08:00 AM'), (4, 1, 'M4', 'Actrapid', NULL, '08:00 AM'),
    (5, 2, 'M5', 'Zolpidem', 4, '10:00 PM'), (6, 2, 'M3', 'Brufen', 3, '08:00 AM'), (7, 2, 'M4', 'Actrapid', NULL, '08:00 AM'),
    (8, 4, 'M1', 'Dolo', 1, 'soon'), (9, 5, 'M1', 'Dolo', 1, '08:00 AM'), (10, 5, 'M1', 'Dolo', 1, '08:00 PM');
INSERT INTO OPPrescriptionLine (ItemSlno, opn_key, ItemCode, ExternalMedicine, MedicineName, Time) VALUES (11, 5, '501', 'Y', 'Ayurvedic', '08:00 AM');
INSERT INTO OPMultiDosage (ItemSlno, MutiDosage, Period, PeriodType) VALUES (4, 1, 3, 'D'), (4, 2, 2, 'D'), (7, 1, 3, 'D'), (7, 4, 2, 'D'), (11, 1, 3, 'D'), (11, 2, 2, 'D');"

    ''' <summary>
    ''' The cookie container keeps the session cookie, so the sign-in carries over to later
    ''' requests. Each PageTests instance has its own client and so its own session.
    ''' </summary>
    ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    ''' <summary>
    ''' url holds the final address of the last response, after redirects. page holds its body, from
    ''' which Go takes the hidden fields for the next postback.
    ''' </summary>
    Dim url As String
    Dim page As String

    ''' <summary>
    ''' Runs once before the first test: it deletes the old database, then runs the site's schema
    ''' script followed by Rows as one batch.
    ''' </summary>
    Shared Sub New()
        File.Delete(Database)
        Sql(File.ReadAllText(Path.Combine(SiteDir, "App_Data", "schema.sql")) & Rows)
    End Sub

    ''' <summary>
    ''' ExecuteScalar runs every statement of the text and returns the first column of the first
    ''' row, a Long for count(*).
    ''' </summary>
    Shared Function Sql(query As String) As Object
        Using cn As New SqliteConnection("Data Source=" & Database), cmd As New SqliteCommand(query, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Opens the page signed out, which sends the browser to the sign-in, and signs in, which returns it to the page.
    Sub Open(query As String)
        Go(SiteUrl & "opprescriptions.aspx?" & query)
        ' The signed-out GET ends on the sign-in page, which carries the page's address in
        ' ReturnUrl.
        Assert.Contains("/login.aspx?ReturnUrl=", url)
        Go(url, "txtUserCode=U1", "txtHoCode=H1", "btSignIn=Sign+in")
        Assert.Equal(SiteUrl & "opprescriptions.aspx?" & query, url)
    End Sub

    Sub Save(ParamArray rowsTicked() As Integer)
        ' %24 is an encoded '$', and the row index is padded to two digits. Save(0, 3) ticks
        ' rptItemSelection$ctl00$chkSelect and rptItemSelection$ctl03$chkSelect, then presses
        ' btSave. Save() presses it with nothing ticked.
        Go(url, rowsTicked.Select(Function(r) "rptItemSelection%24ctl" & r.ToString("00") & "%24chkSelect=on").Concat({"btSave=Save"}).ToArray())
    End Sub

    ' A GET without fields, else a postback of the page's hidden fields and these.
    Sub Go(target As String, ParamArray fields() As String)
        Dim response As HttpResponseMessage
        If fields.Length = 0 Then
            response = client.GetAsync(target).Result
        Else
            ' Name and value are matched separately, so attribute order doesn't matter. The value
            ' is HTML-decoded from the markup and then URL-encoded for the body. The fields passed
            ' in are already encoded.
            Dim hidden = Regex.Matches(page, "<input[^>]*type=""hidden""[^>]*>").Cast(Of Match).
                Select(Function(m) WebUtility.UrlEncode(Regex.Match(m.Value, "name=""([^""]*)").Groups(1).Value) & "=" &
                                   WebUtility.UrlEncode(WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)").Groups(1).Value)))
            response = client.PostAsync(target, New StringContent(String.Join("&", hidden.Concat(fields)), Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        End If
        ' HttpClient follows redirects, so this is the address finally reached, which Open relies
        ' on.
        url = response.RequestMessage.RequestUri.ToString()
        page = response.Content.ReadAsStringAsync().Result
    End Sub

    <Fact>
    Sub OpeningListsTheMedicinesOfTheOPPrescription()
        ' P1's frequencies BD and OD have times and SOS is exempt, so no warning appears.
        Open("Pt_No=P1&DoCode=D1&IpNo=IP1")
        For Each medicine In {"Dolo", "Pan", "Brufen", "Actrapid"}
            Assert.Contains(medicine, page)
        Next
        Assert.DoesNotContain("ShowError('Warning'", page)
    End Sub

    <Fact>
    Sub FrequenciesWithoutTimesAreWarnedOfButNotSOS()
        Open("Pt_No=P2&DoCode=D1&IpNo=IP2")
        ' HS is named twice: once for Zolpidem and once for Actrapid's multi-frequency line on BD
        ' and HS.
        Assert.Contains("ShowError('Warning','Set frequency times for HS ,HS')", page)
    End Sub

    <Fact>
    Sub PatientWithoutOPPrescriptionGetsNoSaveButton()
        Open("Pt_No=P3&DoCode=D1&IpNo=IP3")
        Assert.Contains("No Medicines prescribed during OP visit", page)
        Assert.DoesNotContain("btSave", page)
    End Sub

    <Fact>
    Sub SavingWritesTheTickedMedicinesIntoTheIPPrescription()
        Open("Pt_No=P1&DoCode=D1&IpNo=IP1")
        ' A second signed-in session, on P2, is open while the first saves. The checks below find
        ' only P1's rows, by U1.
        Dim otherUser As New PageTests
        otherUser.Open("Pt_No=P2&DoCode=D1&IpNo=IP2")
        ' Rows follow ItemSlno order, so 0 and 3 are Dolo (BD) and Actrapid (BD and OD).
        Save(0, 3)
        Assert.Contains("ShowSuccess();", page)
        Assert.Equal(2, Regex.Matches(page, "Saved in IP prescription").Count)
        Assert.Equal(1L, Sql("SELECT count(*) FROM IPConsult WHERE PatientNo = 'P1' AND IpNo = 'IP1' AND DoctorCode = 'D1' AND UserCode = 'U1'"))
        ' Actrapid has no single frequency, so it is stored with 0, an empty description and mark
        ' Y.
        Assert.Equal("M1 1 BD ,M4 0  Y", Sql("SELECT group_concat(ItemCode || ' ' || Frequency || ' ' || FrequencyDesc || ' ' || ifnull(MultiDosageMark, ''), ',') FROM IPPrescription WHERE PatientNo = 'P1'"))
        ' Dolo gets BD's two times; Actrapid gets BD's two and OD's one.
        Assert.Equal("M1 08:00 AM,M1 08:00 PM,M4 08:00 AM,M4 08:00 PM,M4 09:00 AM", Sql("SELECT group_concat(f.ItemCode || ' ' || FreqTime) FROM IPFrequency f JOIN IPPrescription USING (IPLineSlno) WHERE PatientNo = 'P1'"))
        Assert.Equal("M4 1 3,M4 2 2", Sql("SELECT group_concat(m.ItemCode || ' ' || DosageCode || ' ' || OMNDays) FROM IPMultiDosage m JOIN IPPrescription USING (IPLineSlno) WHERE PatientNo = 'P1'"))
    End Sub

    <Fact>
    Sub SavingASavedMedicineAgainReplacesItsRows()
        Open("Pt_No=P5&DoCode=D1&IpNo=IP5")
        ' P5's rows 0 and 2 are ItemSlno 9 and the external medicine 11. Saving them twice must
        ' leave one IPPrescription row each and no doubled child rows.
        Save(0, 2)
        Save(0, 2)
        Assert.Equal("9,11", Sql("SELECT group_concat(ItemSlno) FROM IPPrescription WHERE PatientNo = 'P5'"))
        Assert.Equal(2L, Sql("SELECT count(*) FROM IPFrequency f JOIN IPPrescription p USING (IPLineSlno) WHERE p.ItemSlno = 9"))
        ' The external medicine's code 501 lands in both ItemCode and ExternalMedCode.
        Assert.Equal("501 1 3 501,501 2 2 501", Sql("SELECT group_concat(m.ItemCode || ' ' || DosageCode || ' ' || OMNDays || ' ' || ExternalMedCode) FROM IPMultiDosage m JOIN IPPrescription p USING (IPLineSlno) WHERE p.ItemSlno = 11"))
    End Sub

    <Fact>
    Sub SavingIsBlockedForAFrequencyWithoutTimes()
        Open("Pt_No=P2&DoCode=D1&IpNo=IP2")
        ' Row 1 is Zolpidem on HS, which has no times. The warning names HS once and nothing is
        ' written.
        Save(1)
        Assert.Contains("ShowError('Warning','Set frequency times for HS')", page)
        Assert.Equal(0L, Sql("SELECT count(*) FROM IPPrescription WHERE PatientNo = 'P2'"))
    End Sub

    <Fact>
    Sub SavingWithNothingTickedSaysSo()
        Open("Pt_No=P5&DoCode=D1&IpNo=IP5")
        Save()
        Assert.Contains("No Medicines selected", page)
    End Sub

    <Fact>
    Sub AnErrorWhileSavingIsLoggedAndShown()
        Open("Pt_No=P4&DoCode=D1&IpNo=IP4")
        Save(0)
        ' P4's only line has the time 'soon', which can't be converted. The page shows the start
        ' of the conversion error's message, and the log names the failing method.
        Assert.Contains("ShowError('Error','Conversion from string", page)
        Assert.Contains("Method : SavePrescription", File.ReadAllText(Path.Combine(SiteDir, "App_Data", "opprescriptions.log")))
    End Sub
End Class
