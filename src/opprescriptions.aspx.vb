Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Partial Public Class NS_OPPrescriptions
    Inherits System.Web.UI.Page

    Dim objGenFun As New GenFunction
    Dim dtFreqTimes As New DataTable
    Dim dtMultipleFreq As New DataTable

    ''' <summary>
    ''' On the first request this builds empty schemas for both working tables and stores them in
    ''' ViewState before loading. ViewState keeps the object reference and serializes it only when
    ''' the page saves state, so rows that LoadOPPrescriptions adds later in the same request are
    ''' still persisted. On a postback both tables come back from ViewState and nothing is reloaded
    ''' from the database.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            objGenFun.CheckSession()
            dtFreqTimes = New DataTable

            If dtFreqTimes.Columns.Count = 0 Then
                ' Columns added by name alone are String columns, which is why every Select filter
                ' quotes its values. These names must match the columns that GetFrequencyTimes
                ' builds and InserttoDatatable copies across.
                dtFreqTimes.Columns.Add("FreqId")
                dtFreqTimes.Columns.Add("FreqTime")
                dtFreqTimes.Columns.Add("ItemCode")
                dtFreqTimes.Columns.Add("FreqName")
                dtFreqTimes.Columns.Add("FreqCode")
                dtFreqTimes.Columns.Add("FMNTime")
                dtFreqTimes.Columns.Add("FreqDescription")
            End If

            dtMultipleFreq = New DataTable

            If dtMultipleFreq.Columns.Count = 0 Then
                ' ImportRow in LoadOPPrescriptions matches columns by name, ignoring case, and
                ' drops source columns that are missing here. SavePrescription later reads
                ' MutiDosage, MutiDosageDesc, Period, PeriodType, ItemSlno, FreqId, FMCode and
                ' ExtMedCode from these rows.
                dtMultipleFreq.Columns.Add("ItemCode")
                dtMultipleFreq.Columns.Add("ItemSlno")
                dtMultipleFreq.Columns.Add("FreqCode", System.Type.GetType("System.String"))
                dtMultipleFreq.Columns.Add("FreqId")
                dtMultipleFreq.Columns.Add("Period")
                dtMultipleFreq.Columns.Add("PeriodType")
                dtMultipleFreq.Columns.Add("PeriodTypeDesc")
                dtMultipleFreq.Columns.Add("MutiDosageDesc")
                dtMultipleFreq.Columns.Add("Cancelled")
                dtMultipleFreq.Columns.Add("MutiDosage")
                dtMultipleFreq.Columns.Add("OPNKey")
                dtMultipleFreq.Columns.Add("ExtMedCode")
                dtMultipleFreq.Columns.Add("FMCode", System.Type.GetType("System.String"))
            End If
            ViewState("dtFreqTimes") = dtFreqTimes
            ViewState("dtMultipleFreq") = dtMultipleFreq

            LoadOPPrescriptions()
        Else
            ' Both tables are the same objects that will be saved again at the end of this
            ' request, so changes made during the postback carry forward.
            dtFreqTimes = ViewState("dtFreqTimes")
            dtMultipleFreq = ViewState("dtMultipleFreq")
        End If

    End Sub

    ''' <summary>
    ''' Fetches the visit's medicines for the Pt_No and DoCode request values and pulls their
    ''' multi-dosage rows into dtMultipleFreq. For each medicine it asks GetFrequencyTimes to load
    ''' its dosing times into dtFreqTimes, then binds the repeater. Names of medicines whose times
    ''' could not be found are joined into one warning. It runs on the first request and again after
    ''' a successful save, once both tables have been cleared.
    ''' </summary>
    Public Sub LoadOPPrescriptions()
        Dim dtPrescriptions As New DataTable
        Dim objMultiDosage As DataTable

        Dim drMedicine As DataRow
        Dim objIPPrescriptionBLL As New IPPrescriptionBLL
        Dim objPrescriptionBLL As New PrescriptionBLL
        Dim strFreqTime As String = ""

        dtPrescriptions = objIPPrescriptionBLL.LoadOPPrescriptions(Request("Pt_No"), Request("DoCode"))
        Dim drExisting() As DataRow
        Dim c As Integer
        If Not dtPrescriptions Is Nothing AndAlso dtPrescriptions.Rows.Count > 0 Then
            ' Only the first prescription row's opn_key is passed, so multi-dosage rows are loaded
            ' for that key alone.
            objMultiDosage = objPrescriptionBLL.LoadMultiDosage(dtPrescriptions.Rows(0).Item("opn_key"), "", "N", "")
            ' These columns exist so that ImportRow carries them into dtMultipleFreq; "cancelled"
            ' matches "Cancelled" because DataTable column names ignore case. Only FreqId is
            ' filled below, so cancelled and OPNKey arrive empty.
            objMultiDosage.Columns.Add("cancelled")
            objMultiDosage.Columns.Add("OPNKey")
            objMultiDosage.Columns.Add("FreqId")
            If objMultiDosage.Rows.Count > 0 Then
                For items As Integer = 0 To objMultiDosage.Rows.Count - 1
                    ' FreqId is one more than the number of rows already imported with the same
                    ' ItemCode and MutiDosage. Example: if item A has MutiDosage 5 twice, the
                    ' first row finds no match and gets 1, and once it is imported the second row
                    ' finds one match and gets 2. A different MutiDosage starts again at 1.
                    If objMultiDosage.Rows.Count > 0 And dtMultipleFreq.Select("ItemCode='" & objMultiDosage.Rows(items).Item("ItemCode") & "' and MutiDosage='" & objMultiDosage.Rows(items).Item("MutiDosage") & "'").Count > 0 Then
                        objMultiDosage.Rows(items).Item("FreqId") = dtMultipleFreq.Select("ItemCode='" & objMultiDosage.Rows(items).Item("ItemCode") & "' and MutiDosage='" & objMultiDosage.Rows(items).Item("MutiDosage") & "'").Count + 1
                    Else
                        objMultiDosage.Rows(items).Item("FreqId") = 1
                    End If
                    ' Rows are imported one at a time inside the loop so that the count above sees
                    ' the rows imported before it.
                    dtMultipleFreq.ImportRow(objMultiDosage.Rows(items))
                Next
            End If
            For Each drMedicine In dtPrescriptions.Rows
                ' The null test runs first through AndAlso, and only the text "true" routes a
                ' medicine through its multi-dosage rows.
                If Not IsDBNull(drMedicine.Item("MultipleFreq")) AndAlso drMedicine.Item("MultipleFreq") = "true" Then
                    drExisting = dtMultipleFreq.Select("ItemCode='" & drMedicine.Item("ItemCode") & "'")
                    If drExisting.Length > 0 Then
                        For c = 0 To drExisting.Length - 1
                            ' In the multi-dosage case each row's MutiDosage value is passed as
                            ' the frequency code, with IsMultiFreq set. A False result means no
                            ' dosing times were stored for that dosage, so its description is
                            ' added to the warning list, separated by " ,".
                            If GetFrequencyTimes(drMedicine.Item("ItemCode"), drExisting(c).Item("MutiDosage"), drExisting(c).Item("MutiDosageDesc"), True) = False Then
                                If strFreqTime <> "" Then
                                    strFreqTime = strFreqTime & " ," & drExisting(c).Item("MutiDosageDesc") & ""
                                Else
                                    strFreqTime = drExisting(c).Item("MutiDosageDesc")
                                End If
                            End If
                        Next
                    End If
                Else
                    ' For a single frequency, a False result means FrequencyCode was null, unknown
                    ' or had no time split (and was not SOS). The Frequency text is then queued
                    ' for the warning.
                    If GetFrequencyTimes(drMedicine.Item("ItemCode"), drMedicine.Item("FrequencyCode"), drMedicine.Item("Frequency")) = False Then
                        If strFreqTime <> "" Then
                            strFreqTime = strFreqTime & " ," & drMedicine.Item("Frequency") & ""
                        Else
                            strFreqTime = drMedicine.Item("Frequency")
                        End If
                    End If
                End If
            Next
            rptItemSelection.DataSource = dtPrescriptions
            rptItemSelection.DataBind()


            If strFreqTime <> "" Then


                ' JavaScriptStringEncode escapes the names so they cannot break out of the
                ' single-quoted script literal.
                RunScript("ShowError('Warning','Set frequency times for " & System.Web.HttpUtility.JavaScriptStringEncode(strFreqTime) & "');", True)
            End If
        Else
            ' This also covers a null result from the lookup; hiding Save stops a save from being
            ' attempted with an empty repeater.
            RunScript("ShowError('Warning', 'No Medicines prescribed during OP visit');", True)
            btSave.Visible = False

        End If



    End Sub
    ''' <summary>
    ''' Before saving, every repeater row, checked or not, must have at least one row for its item
    ''' in dtFreqTimes. Otherwise its hidFrequency text is collected and the save is refused with a
    ''' warning. After a successful SavePrescription both tables are emptied and reloaded from the
    ''' database, so the page shows the stored state.
    ''' </summary>
    Protected Sub btSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btSave.Click
        Dim strFreqTime As String = ""


        If rptItemSelection.Items.Count > 0 Then


            For rowcount As Integer = 0 To rptItemSelection.Items.Count - 1
                Dim drFreqTimes() As DataRow

                ' The repeater item's hidden hidItemCode is the key that links the displayed row
                ' to its stored times.
                drFreqTimes = dtFreqTimes.Select("ItemCode='" & DirectCast(rptItemSelection.Items(rowcount).FindControl("hidItemCode"), HtmlInputHidden).Value & "'")

                If drFreqTimes.Count = 0 Then
                    If strFreqTime <> "" Then
                        ' The separator here is "," with no space, unlike the warning built during
                        ' loading.
                        strFreqTime = strFreqTime & "," & DirectCast(rptItemSelection.Items(rowcount).FindControl("hidFrequency"), HtmlInputHidden).Value
                    Else
                        strFreqTime = DirectCast(rptItemSelection.Items(rowcount).FindControl("hidFrequency"), HtmlInputHidden).Value
                    End If
                End If

            Next

            If strFreqTime <> "" Then
                RunScript("ShowError('Warning','Set frequency times for " & System.Web.HttpUtility.JavaScriptStringEncode(strFreqTime) & "');", True)
            Else


                If SavePrescription() = True Then
                    ' Clear keeps the column schemas, which LoadOPPrescriptions relies on when it
                    ' imports rows and InserttoDatatable when it adds them.
                    dtFreqTimes.Clear()
                    dtMultipleFreq.Clear()
                    LoadOPPrescriptions()
                End If
            End If
        Else
            RunScript("ShowError('Warning','No Medicines for saving');", True)
        End If
    End Sub
    ''' <summary>
    ''' With addScriptTag set, the script is wrapped in a jQuery document-ready handler so it runs
    ''' after the page loads. The final True argument to RegisterClientScriptBlock adds the script
    ''' tags itself. The key joins the current time to the second with a Rnd value, so several calls
    ''' in one request get distinct keys and none is dropped as a duplicate.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then Script = "$(document).ready(function() {   " & Script & "});"


        ScriptManager.RegisterClientScriptBlock(Me, [GetType](), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
    ''' <summary>
    ''' Looks up the frequency by code and fetches the dosing-time split for its FM_CODE. It builds
    ''' one row per time in a local table, hands that table over through Session("Freqdt") and calls
    ''' InserttoDatatable to merge it into the page table. It returns True when rows were stored. It
    ''' returns False for a null code, an unknown code or an empty split; with an empty split and no
    ''' SOS, control reaches End Function and the Boolean default False is returned.
    ''' </summary>
    Public Function GetFrequencyTimes(ByVal ItemCode As String, ByVal FreqCode As Object, ByVal Frequency As String, Optional ByVal IsMultiFreq As Boolean = False) As Boolean

        Dim ObjMedicineBLL As New MedicineBLL 'Define BLL class object
        Dim dtFrequencies As New DataTable
        ' A null code skips the lookup and leaves the table empty, so the function returns False.
        If Not IsDBNull(FreqCode) Then


            dtFrequencies = ObjMedicineBLL.GetFrequencyByCode(FreqCode)
        End If
        If dtFrequencies IsNot Nothing Then
            If dtFrequencies.Rows.Count > 0 Then
                Dim ObjDrugBll As New DrugBLL
                Dim drFreqTimes As DataTableReader
                Dim drFreqTime As DataRow
                Dim intCount As Integer = 1
                ' This local table hides the page field of the same name; Me.dtFreqTimes below
                ' refers to the page-level table.
                Dim dtFreqTimes = New DataTable

                dtFreqTimes.Columns.Add("FreqId")
                dtFreqTimes.Columns.Add("FreqName")
                dtFreqTimes.Columns.Add("FreqTime")
                dtFreqTimes.Columns.Add("FreqCode")
                dtFreqTimes.Columns.Add("ItemCode")
                dtFreqTimes.Columns.Add("FMNTime")
                dtFreqTimes.Columns.Add("FreqDescription")

                ' A null FM_CODE is replaced by an empty string before the time split is
                ' requested.
                drFreqTimes = ObjDrugBll.GetDosageTimeSplit(IIf(Not IsDBNull(dtFrequencies.Rows(0).Item("FM_CODE")), dtFrequencies.Rows(0).Item("FM_CODE"), "")).CreateDataReader()

                dtFreqTimes.Clear()

                If drFreqTimes.HasRows Then 'Checks to see whether the dataset reader has records

                    Do While drFreqTimes.Read() 'Loop through the data in the datareader

                        drFreqTime = dtFreqTimes.NewRow() ' create the row of the datatable
                        ' For multi-dosage, the first time row of each call gets FreqId 1. Each
                        ' later row gets one more than the number of rows already in the page
                        ' table for this item and FM_CODE, which is 1 when none are stored yet.
                        ' Otherwise rows are numbered 1, 2, 3 in read order.
                        If IsMultiFreq Then
                            If dtFreqTimes.Rows.Count > 0 Then
                                If Me.dtFreqTimes.Select("ItemCode='" & ItemCode & "' and FreqCode='" & dtFrequencies.Rows(0).Item("FM_CODE") & "' ").Count = 0 Then
                                    drFreqTime("FreqId") = 1
                                Else
                                    drFreqTime("FreqId") = Me.dtFreqTimes.Select("ItemCode='" & ItemCode & "' and FreqCode='" & dtFrequencies.Rows(0).Item("FM_CODE") & "'").Count + 1
                                End If
                            Else
                                drFreqTime("FreqId") = 1
                            End If
                        Else
                            drFreqTime("FreqId") = intCount 'Increment value
                        End If

                        drFreqTime("FreqName") = drFreqTimes("FMC_DESC") 'Add frequency names
                        drFreqTime("FreqTime") = drFreqTimes("FMN_TIME") 'FrequencyTime in Options Format
                        drFreqTime("FreqCode") = dtFrequencies.Rows(0).Item("FM_CODE")

                        drFreqTime("ItemCode") = ItemCode
                        ' A fixed date is put in front of the time text, so FMNTime holds a full
                        ' date-time string built from the same time.
                        drFreqTime("FMNTime") = "01/01/1900" & " " & drFreqTimes("FMN_TIME")
                        drFreqTime("FreqDescription") = ""

                        intCount = intCount + 1 'INcrement the number to next value
                        dtFreqTimes.Rows.Add(drFreqTime)
                    Loop

                End If


                If dtFreqTimes IsNot Nothing Then
                    If dtFreqTimes.Rows.Count > 0 Then

                        ' Session("Freqdt") is the only channel to InserttoDatatable, so it must
                        ' be set before that call.
                        Session("Freqdt") = dtFreqTimes
                        InserttoDatatable()
                        Return True
                    Else
                        ' Concatenating String.Empty turns a Nothing description into "". An SOS
                        ' frequency with no split still gets one placeholder time of 11:59 PM with
                        ' an empty FreqCode, so it passes the save check; intCount is still 1
                        ' here.
                        If Frequency & String.Empty <> "" And Frequency.Contains("SOS") Then

                            drFreqTime = dtFreqTimes.NewRow()
                            drFreqTime("FreqId") = intCount 'Increment value
                            drFreqTime("FreqTime") = "11:59 PM" 'FrequencyTime in Options Format
                            drFreqTime("FreqCode") = ""
                            drFreqTime("ItemCode") = ItemCode
                            drFreqTime("FMNTime") = "01/01/1900 11:59 PM"
                            drFreqTime("FreqDescription") = ""
                            dtFreqTimes.Rows.Add(drFreqTime)
                            Session("Freqdt") = dtFreqTimes
                            InserttoDatatable()
                            Return True
                        End If

                    End If
                Else
                    Return False

                End If

            Else
                Return False

            End If
        Else
            Return False

        End If
    End Function
    ''' <summary>
    ''' Merges the table left in Session("Freqdt") into the page's dtFreqTimes. First it removes
    ''' every page row with the same ItemCode and FreqCode as that table's first row, then it copies
    ''' all of its rows across. This replaces rather than duplicates: if item A with code X had 3
    ''' rows and the new split has 2, A/X ends with 2 rows. All rows from one GetFrequencyTimes call
    ''' share one FreqCode, so the first row stands for all of them.
    ''' </summary>
    Public Sub InserttoDatatable()
        Dim drRows() As DataRow
        Dim dtFreqdt As DataTable = Session("Freqdt")

        If dtFreqdt IsNot Nothing Then
            If dtFreqdt.Rows.Count > 0 Then

                drRows = dtFreqTimes.Select("ItemCode='" & dtFreqdt.Rows(0).Item("ItemCode") & "' and FreqCode='" & dtFreqdt.Rows(0).Item("FreqCode") & "'")
                If Not drRows Is Nothing Then

                    If drRows.Count() > 0 Then
                        For Each dr As DataRow In drRows
                            ' Select returns a separate array, so removing rows from the table
                            ' while looping over that array does not affect the loop.
                            dtFreqTimes.Rows.Remove(dr)
                        Next
                    End If
                End If

                For Each dr As DataRow In dtFreqdt.Rows
                    Dim drRow As DataRow
                    drRow = dtFreqTimes.NewRow()

                    drRow("FreqId") = dr.Item("FreqId")
                    drRow("FreqTime") = dr.Item("FreqTime")
                    drRow("ItemCode") = dr.Item("ItemCode")
                    drRow("FreqName") = dr.Item("FreqName")
                    drRow("FreqCode") = dr.Item("FreqCode")
                    drRow("FMNTime") = dr.Item("FMNTime")
                    drRow("FreqDescription") = dr.Item("FreqDescription")
                    dtFreqTimes.Rows.Add(drRow)
                Next
                ' AcceptChanges marks every row as Unchanged; the removed rows are already gone
                ' from the collection.
                dtFreqTimes.AcceptChanges()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Builds one IPPrescMedDto for each checked repeater row from its hidden inputs, attaches its
    ''' times from dtFreqTimes and its multi-dosage rows from dtMultipleFreq, then saves them all
    ''' with one SaveFromNS call. It returns True only when that call reports success. An item with
    ''' no stored times exits early with False before anything is saved, and any exception is
    ''' logged, shown and returns False.
    ''' </summary>
    Private Function SavePrescription() As Boolean

        Dim objPrescMedList As New IPPrescMedDto
        Dim objPrescMedDto As New List(Of IPPrescMedDto) 'Define DTO class object
        Dim objConsultDto As New IPConsultDto 'Define DTO class object
        Dim objPrescriptionDto As New IPPrescriptionDto 'Define DTO class object
        Dim objPrescBLL As New IPPrescriptionBLL 'Define BLL class object
        Dim objFreqDto As Frequency
        Dim objGenFunc As New GenFunction()
        Try
            With rptItemSelection
                For rowcount As Integer = 0 To rptItemSelection.Items.Count - 1

                    If DirectCast(.Items(rowcount).FindControl("chkSelect"), CheckBox).Checked = True Then 'To check whether the row is selected

                        objPrescMedList = New IPPrescMedDto 'Define DTO class object

                        ' For an external medicine only the numeric external code is kept; Val
                        ' gives 0 for empty or non-numeric text, and the generic and medicine
                        ' codes are blanked.
                        If DirectCast(.Items(rowcount).FindControl("hidExternalMedicine"), HtmlInputHidden).Value = "Y" Then
                            objPrescMedList.ExternalMedicineCode = Val(DirectCast(.Items(rowcount).FindControl("hidItemCode"), HtmlInputHidden).Value)
                            objPrescMedList.GenericCode = "" 'Assign a empty value
                            objPrescMedList.MedicineCode = "" 'Assign a empty value

                        Else
                            objPrescMedList.ExternalMedicineCode = 0
                            objPrescMedList.GenericCode = DirectCast(.Items(rowcount).FindControl("hidGenericCode"), HtmlInputHidden).Value 'Save Generic Code
                            objPrescMedList.MedicineCode = DirectCast(.Items(rowcount).FindControl("hidItemCode"), HtmlInputHidden).Value 'Save Medicine Code
                        End If
                        objPrescMedList.GenericName = DirectCast(.Items(rowcount).FindControl("hidGenericName"), HtmlInputHidden).Value 'Save GenericName Name
                        objPrescMedList.MedicineName = DirectCast(.Items(rowcount).FindControl("hidMedicineName"), HtmlInputHidden).Value 'Save Medicine Name
                        ' Val reads only the leading number, so "2 tabs" becomes 2 and empty text
                        ' becomes 0.
                        objPrescMedList.Dosage = Val(DirectCast(.Items(rowcount).FindControl("hidDosage"), HtmlInputHidden).Value) 'Save Dosage

                        objPrescMedList.FrequencyDesc = DirectCast(.Items(rowcount).FindControl("hidFrequency"), HtmlInputHidden).Value
                        objPrescMedList.Frequency = Val(DirectCast(.Items(rowcount).FindControl("hidFrequencyCode"), HtmlInputHidden).Value)
                        objPrescMedList.FMCode = DirectCast(.Items(rowcount).FindControl("hidFMCode"), HtmlInputHidden).Value


                        objPrescMedList.Route = Val(DirectCast(.Items(rowcount).FindControl("hidRouteCode"), HtmlInputHidden).Value) 'Save Route Code
                        objPrescMedList.Remarks = DirectCast(.Items(rowcount).FindControl("hidRemarks"), HtmlInputHidden).Value 'Save Remarks
                        objPrescMedList.RemarkCode = Val(DirectCast(.Items(rowcount).FindControl("hidRemarkCode"), HtmlInputHidden).Value) 'Save Remarks Code
                        objPrescMedList.Strength = DirectCast(.Items(rowcount).FindControl("hidStrength"), HtmlInputHidden).Value 'Save Strength
                        objPrescMedList.UOM = DirectCast(.Items(rowcount).FindControl("hidUOMCode"), HtmlInputHidden).Value 'Save UOM
                        objPrescMedList.Period = DirectCast(.Items(rowcount).FindControl("hidPeriod"), HtmlInputHidden).Value 'Save Period
                        objPrescMedList.PeriodType = DirectCast(.Items(rowcount).FindControl("hidPeriodType"), HtmlInputHidden).Value 'Save Period Type
                        objPrescMedList.TotalQty = DirectCast(.Items(rowcount).FindControl("hidTotalQty"), HtmlInputHidden).Value
                        objPrescMedList.UserCode = Session("UserCode")
                        objPrescMedList.Mrp = DirectCast(.Items(rowcount).FindControl("hidMrp"), HtmlInputHidden).Value 'Save MRP


                        objPrescMedList.ItemSlno = DirectCast(.Items(rowcount).FindControl("hidItemSlno"), HtmlInputHidden).Value

                        objPrescMedList.Status = CInt(IIf(DirectCast(.Items(rowcount).FindControl("hidStatus"), HtmlInputHidden).Value = "", 0, DirectCast(.Items(rowcount).FindControl("hidStatus"), HtmlInputHidden).Value))
                        ' CDate throws on an empty or unreadable hidTime; the Catch below then
                        ' abandons the whole save.
                        objPrescMedList.ScheduleTime = CDate(DirectCast(.Items(rowcount).FindControl("hidTime"), HtmlInputHidden).Value)
                        objPrescMedList.VSCCatagory = DirectCast(.Items(rowcount).FindControl("hidCatagoryAlias"), HtmlInputHidden).Value


                        ' Status ends as 1 only when hidSaved holds "true", and 0 in every other
                        ' case.
                        If DirectCast(.Items(rowcount).FindControl("hidSaved"), HtmlInputHidden).Value = "true" Then
                            objPrescMedList.Status = 1
                        Else : objPrescMedList.Status = 0
                        End If
                        ' Len of a missing session value is 0, so MhCode falls back to an empty
                        ' string.
                        If Len(Session("HoCode")) > 0 Then
                            objPrescMedList.MhCode = Session("HoCode").ToString().Trim 'To save hospital information
                        Else
                            objPrescMedList.MhCode = "" 'Assign a empty value
                        End If
                        objPrescMedList.CVSlno = "" 'Assign a empty value
                        objPrescMedList.TRSlno = "" 'Assign a empty value
                        ' An edited row keeps its own visit date from txtVisitDate. Otherwise the
                        ' current time is formatted with the invariant culture and parsed back
                        ' with the same pattern, so the format is the same whatever the server's
                        ' culture.
                        If objPrescMedList.Edited = True Then
                            Dim strPrescDate As String = DirectCast(.Items(rowcount).FindControl("txtVisitDate"), HtmlInputHidden).Value
                            objGenFunc.ConvertToDate(strPrescDate, objPrescMedList.PrescDate, "dd/MM/yyyy hh:mm:ss tt")

                        Else
                            objGenFunc.ConvertToDate(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), objPrescMedList.PrescDate, "dd/MM/yyyy hh:mm:ss tt")
                        End If
                        Dim strItemCode As String = DirectCast(.Items(rowcount).FindControl("hidItemCode"), HtmlInputHidden).Value
                        objPrescMedList.IsSchedGeneration = "Y"
                        objPrescMedList.IsMedReqToPharmacy = "N"
                        objPrescMedList.OnceOnly = "N"

                        ' These header values are the same for every row; they are set inside the
                        ' loop and used once after it.
                        objConsultDto.DoctorCode = Request("DoCode") 'Save hidden doctor code
                        objConsultDto.VisitSlNo = Request("IpNo") 'Save hidden visit Number
                        objConsultDto.PatientNo = Request("pt_no") 'Save Hidden Patient ID


                        objGenFunc.ConvertToDate(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), objConsultDto.VisitDate, "dd/MM/yyyy hh:mm:ss tt")

                        ' Times are attached only to rows that are neither removed nor edited.
                        ' Each matching dtFreqTimes row becomes one Frequency entry, and its
                        ' FreqCode is sent as FMCode.
                        If Not dtFreqTimes Is Nothing AndAlso dtFreqTimes.Rows.Count > 0 And objPrescMedList.Removed = False And objPrescMedList.Edited = False Then
                            Dim drFreq() As DataRow
                            drFreq = dtFreqTimes.Select("ItemCode='" + strItemCode + "'", "")
                            If drFreq.Count > 0 Then

                                For Each dr As DataRow In drFreq
                                    objFreqDto = New Frequency
                                    objFreqDto.ItemCode = dr.Item("ItemCode").ToString()
                                    objFreqDto.FreqId = dr.Item("FreqId").ToString()
                                    objFreqDto.FreqTime = dr.Item("FreqTime").ToString()
                                    objFreqDto.FMCode = dr.Item("FreqCode").ToString()
                                    objPrescMedList.lstFreqList.Add(objFreqDto)

                                Next
                            Else
                                ' Exit Function returns the Boolean default False, so no medicine
                                ' from this save attempt reaches SaveFromNS.
                                RunScript("ShowError('Error','Set frequency time for " + System.Web.HttpUtility.JavaScriptStringEncode(objPrescMedList.MedicineName) + " ');", False)
                                Exit Function
                            End If
                        End If

                        ' Any stored multi-dosage row turns this medicine into a multi-dosage
                        ' entry. The total quantity becomes MultiDosageQty and the single
                        ' frequency code and description are cleared, so the schedule comes from
                        ' lstMultiDosage.
                        If Not dtMultipleFreq Is Nothing AndAlso dtMultipleFreq.Select("ItemCode='" + strItemCode + "' ").Count > 0 Then
                            objPrescMedList.MultiDosageMark = "Y"
                            objPrescMedList.MultiDosageQty = objPrescMedList.TotalQty
                            objPrescMedList.Frequency = 0
                            objPrescMedList.FrequencyDesc = ""
                            Dim drMultiDosage() As DataRow
                            If strItemCode <> "" Then
                                drMultiDosage = dtMultipleFreq.Select("ItemCode='" + strItemCode + "' ")
                            End If

                            If drMultiDosage.Count > 0 Then
                                Dim strMultiFreq As String = "'"

                                Dim l As Integer = 0
                                ' The index l walks drMultiDosage in the same order as the loop.
                                ' IMNSlno takes the FreqId numbering made in LoadOPPrescriptions,
                                ' and OMNSlNo the row's ItemSlno.
                                For Each Dr As DataRow In (drMultiDosage)
                                    Dim objMultipleDosage As New MultiDosage
                                    objMultipleDosage.ItemCode = drMultiDosage(l).Item("ItemCode").ToString()
                                    objMultipleDosage.DosageCode = drMultiDosage(l).Item("MutiDosage").ToString()
                                    objMultipleDosage.OMNDays = drMultiDosage(l).Item("Period")
                                    objMultipleDosage.OMNSlNo = drMultiDosage(l).Item("ItemSlNo")
                                    objMultipleDosage.IMNSlno = drMultiDosage(l).Item("FreqId")
                                    objMultipleDosage.PeriodType = drMultiDosage(l).Item("PeriodType").ToString()
                                    objMultipleDosage.FMCode = drMultiDosage(l).Item("FMCode").ToString()


                                    ' An empty external code is sent as 0.
                                    If drMultiDosage(l).Item("ExtMedCode").ToString() <> "" Then
                                        objMultipleDosage.ExternalMedCode = drMultiDosage(l).Item("ExtMedCode").ToString()
                                    Else
                                        objMultipleDosage.ExternalMedCode = 0
                                    End If
                                    ' The descriptions are joined with commas in row order; for
                                    ' example, BD then TDS gives "BD,TDS".
                                    If l = 0 Then
                                        strMultiFreq = (drMultiDosage(l).Item("MutiDosageDesc").ToString())

                                    Else
                                        strMultiFreq = strMultiFreq & "," & (drMultiDosage(l).Item("MutiDosageDesc").ToString())
                                    End If
                                    l = l + 1
                                    objPrescMedList.lstMultiDosage.Add(objMultipleDosage)

                                Next
                                objPrescMedList.MultiDosageFreq = strMultiFreq
                            End If
                        End If

                        objPrescMedDto.Add(objPrescMedList) 'All data in the objPrescMedList object adding to objPrescMedDto for saving

                    End If
                Next
            End With

            ' The consult and prescription headers are finished once after the loop and carry the
            ' session user and the pt_no request value.
            objConsultDto.UserCode = Session("UserCode") 'Save logged in user code
            objConsultDto.IPOthrAdvice = "" 'Other advice information
            objConsultDto.CVSlno = "" 'CV Slno
            objConsultDto.TRSlno = "" 'TR Slno
            objPrescriptionDto.PatientNo = Request("pt_no") 'Save Hidden Patient ID
            objPrescriptionDto.UserCode = Session("UserCode") 'Save logged in user code
            objPrescriptionDto.RequestToPharmacy = False 'Save RequestToPharmacy
            objPrescriptionDto.PharmacyCode = "" 'Save PharmacyCode 
            objPrescriptionDto.RequestPriority = "" ' assign  blank

            If objPrescMedDto.Count > 0 Then 'To check the datalist contains any row
                objPrescriptionDto.MedicineList = objPrescMedDto
                ' One call saves all selected medicines together; its result is what btSave_Click
                ' checks before it clears and reloads.
                Dim Saved As Boolean = objPrescBLL.SaveFromNS(objPrescriptionDto, objConsultDto, "", 0, Nothing)  'To save the Prescription 

                If Saved = True Then
                    RunScript("ShowSuccess();", True)
                End If
                Return Saved
            Else
                ' This branch is reached when no row was checked.
                RunScript("ShowError('Warning','No Medicines selected')", True)
                Return False
            End If
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw request URL before
            ' the message is shown; it is script-encoded because it is placed inside a quoted
            ' literal.
            objGenFunc.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','" + System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) + "');", False)
            Return False

        End Try

    End Function


End Class
