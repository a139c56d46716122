Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports DLL_Connection
Imports DLL_Patient_Record
Imports DLL_SQL
Imports MySqlConnector
Imports Xunit

''' <summary>
''' Each test puts its own rows (ids below 100) into the database that tests/run recreates.
''' </summary>
Public Class PatRcdTests
    ''' <summary>
    ''' Used both when InsertPatient encrypts names and when PatRcd decrypts them, so the stored
    ''' names only read back correctly because both use this one value.
    ''' </summary>
    Private Const sKey As String = "k3y"

    Private Function Cmd(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As MySqlCommand
        Dim cmdSQL As New MySqlCommand(psSQL)
        For a = 0 To pValues.Length - 1
            cmdSQL.Parameters.AddWithValue("@p" & a, pValues(a))
        Next
        Return cmdSQL
    End Function

    Private Sub Exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object)
        ' Runs in the tcma database with no transaction and no message box; a failed statement
        ' fails the test through Assert.True.
        Assert.True(New clsDB().bExNonQuery(Cmd(psSQL, pValues), False, "", "tcma"))
    End Sub

    Private Sub Insert(ByVal psTable As String, ByVal ParamArray pValues() As Object)
        ' Builds one placeholder per value, so three values give VALUES (@p0, @p1, @p2). The
        ' values must therefore follow the table's column order.
        Exec("INSERT INTO " & psTable & " VALUES (" & String.Join(", ", pValues.Select(Function(v, a) "@p" & a)) & ")", pValues)
    End Sub

    Private Sub InsertPatient(ByVal psPatID As String, ByVal psChiName As String, ByVal psEngName As String, ByVal psSex As String)
        ' Encrypts in the server as TO_BASE64(AES_ENCRYPT(name, @p4)), the stored form that both
        ' the SQL decryption and clsOther.AES_Decrypt undo.
        Exec("INSERT INTO patient VALUES (@p0, TO_BASE64(AES_ENCRYPT(@p1, @p4)), TO_BASE64(AES_ENCRYPT(@p2, @p4)), @p3)", psPatID, psChiName, psEngName, psSex, sKey)
    End Sub

    Private Function PatRcd(ByVal psPatID As String, Optional ByVal psLang As String = "en") As clsPatRcd
        ' The language code and 0 are passed to the constructor, and the key is always sKey.
        Return New clsPatRcd(psLang, 0) With {.PatID = psPatID, .DecryptCode = sKey}
    End Function

    Private Function Values(ByVal pdv As DataView, ByVal psColumn As String) As String()
        ' Reads one column of each row in view order as text, so numbers compare as strings.
        Return pdv.Cast(Of DataRowView).Select(Function(r) r(psColumn).ToString).ToArray
    End Function

    Private Function LogLength() As Long
        Dim fi As New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ".TCMA", "ErrorLog.txt"))
        ' A missing log counts as length 0, so the first logged error still shows up as growth.
        Return If(fi.Exists, fi.Length, 0)
    End Function

    <Fact>
    Public Sub PackingSettingsAreRead()
        Insert("general_setting", "packing_machine_installed", "1")
        Insert("general_setting", "packing_per_time", "3")
        Insert("general_setting", "packing_weight_per_pack", "2.5")
        Dim rcd As clsPatRcd = PatRcd("P3")

        rcd.fetchPackageSetting()

        Assert.True(rcd.PackInstalled)
        Assert.Equal(3, rcd.PackPerTime)
        Assert.Equal(2.5, rcd.PackWeight)
    End Sub

    <Fact>
    Public Sub PatientHeaderShowsTheNameOfTheLanguageAndTheVisits()
        InsertPatient("P2", "陳美玲", "Chan Mei Ling", "F")
        Insert("registration", "R4", "P2", "2025-01-02", 4)
        Insert("registration", "R5", "P2", "2025-02-03", 4)
        Dim lblName As New Label
        Dim lblVisits As New Label

        ' refreshPatInfo returns the patient's sex. With "en" the name label shows the English
        ' name followed by the id in brackets, and the visits label shows the registration count.
        Assert.Equal("F", PatRcd("P2").refreshPatInfo(lblName, lblVisits))
        Assert.Equal("Chan Mei Ling (P2)", lblName.Text)
        Assert.Equal("2", lblVisits.Text)

        PatRcd("P2", "sc").refreshPatInfo(lblName, lblVisits)
        Assert.Equal("陳美玲 (P2)", lblName.Text)

        ' An unknown patient returns "" and leaves the labels alone; the name label still holds
        ' the text from the previous call.
        Assert.Equal("", PatRcd("P99").refreshPatInfo(lblName, lblVisits))
        Assert.Equal("陳美玲 (P2)", lblName.Text)
    End Sub

    <Fact>
    Public Sub RecordListShowsThePatientsRegistrations()
        Insert("registration", "R1", "P1", "2024-03-01 10:00", 4)
        Insert("registration", "R2", "P1", "2025-05-02 11:30", 4)
        Insert("registration", "R3", "P9", "2025-01-01", 4)

        ' Newest first, so R2 (2025) comes before R1 (2024); R3 belongs to another patient and is
        ' left out.
        Dim dv As DataView = PatRcd("P1").refreshRcdList(, "")

        Assert.Equal({"R2", "R1"}, Values(dv, "reg_id"))
        Assert.Equal("2024-03-01 10:00", dv(1)("reg_dt"))
        ' The year "2024" keeps only R1.
        Assert.Equal({"R1"}, Values(PatRcd("P1").refreshRcdList(, "2024"), "reg_id"))
    End Sub

    <Fact>
    Public Sub RecordListWithoutRegistrationsHasOneNoRecordRowInTheLanguage()
        ' Each string is a two-letter language code, a space and the text expected in the
        ' placeholder row; Substring(0, 2) and Substring(3) split it.
        For Each sLang_Text In {"en No record", "sc 没有纪录", "tc 沒有紀錄"}
            Dim dv As DataView = PatRcd("P99", sLang_Text.Substring(0, 2)).refreshRcdList()

            ' A patient without registrations still gets exactly one row, and its reg_id is "",
            ' the value ShowRecord skips.
            Assert.Equal({""}, Values(dv, "reg_id"))
            Assert.Equal(sLang_Text.Substring(3), dv(0)("reg_dt"))
        Next
    End Sub

    <Fact>
    Public Sub ConsultationComesWithTheNamesDecrypted()
        InsertPatient("P6", "李四", "Lee Sze", "M")
        Insert("registration", "R6", "P6", "2025-06-01", 4)
        Insert("consultation", "R6", "Headache", "Liver yang rising")

        ' The names come back decrypted, even though the patient table stores them encrypted.
        Dim dv As DataView = PatRcd("P6").dvFetchConsultation("R6")

        Assert.Equal("李四", dv(0)("pat_chi_name"))
        Assert.Equal("Liver yang rising", dv(0)("con_diagnosis"))
    End Sub

    <Fact>
    Public Sub PrescriptionsAreCountedAndFilteredByNumber()
        ' Two herb rows share R7-P01, so three rows hold two prescriptions.
        Insert("prescription", "R7-P01", "R7", "Ginseng", 9)
        Insert("prescription", "R7-P01", "R7", "Licorice", 3)
        Insert("prescription", "R7-P02", "R7", "Ginger", 6)
        Dim rcd As clsPatRcd = PatRcd("P7")

        Assert.Equal(3, rcd.dvFetchPrescription("R7").Count)
        Assert.Equal(2, rcd.iCountPrescription("R7"))
        ' Number 2 selects R7-P02, the only prescription with Ginger.
        Assert.Equal({"Ginger"}, Values(rcd.dvFilterPrescription(2), "herb_name"))
    End Sub

    <Fact>
    Public Sub AcupointsAreCountedAndFilteredByNumber()
        Insert("acupoint", "R8-A01", "R8", "Hegu")
        Insert("acupoint", "R8-A02", "R8", "Zusanli")
        Insert("acupoint", "R8-A02", "R8", "Neiguan")
        Dim rcd As clsPatRcd = PatRcd("P8")

        Assert.Equal(3, rcd.dvFetchAcupoint("R8").Count)
        Assert.Equal(2, rcd.iCountAcupoint("R8"))
        ' Number 1 selects R8-A01, so both rows of A02 are left out.
        Assert.Equal({"Hegu"}, Values(rcd.dvFilterAcupoint(1), "acup_name"))
    End Sub

    <Fact>
    Public Sub MassageIsListed()
        Insert("massage", "R9", "Neck", 15)

        Assert.Equal({"Neck"}, Values(PatRcd("P9").dvFetchMassage("R9"), "massage_part"))
    End Sub

    <Fact>
    Public Sub PicturesAreThumbnailsFoundAgainUnderSourceOrThePlaceholder()
        Dim dsConfig As New DataSet
        dsConfig.ReadXml(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ".TCMA", "Config"))
        ' Source is read from the same Config file as the connection rows. The path stored below
        ' is expected to come back rebuilt on Source\2014, as the assert on dv(0) shows.
        Dim sDir As String = dsConfig.Tables(0).Select("name = 'Source'")(0)("value") & "\2014"
        Dim bmpPicture As New Bitmap(100, 50)
        Dim bmpPlaceholder As New Bitmap(72, 72)
        ' Solid colours let the centre pixel show which image a thumbnail came from.
        Graphics.FromImage(bmpPicture).Clear(Color.Blue)
        Graphics.FromImage(bmpPlaceholder).Clear(Color.Red)
        Directory.CreateDirectory(sDir)
        Using fs As FileStream = File.Create(sDir & "\R13.png")
            bmpPicture.Save(fs, ImageFormat.Png)
        End Using
        Insert("image_detail", "R13", "\old\Image\2014\R13.png")
        ' No file is ever written for this path, so its thumbnail is expected to be the red
        ' placeholder.
        Insert("image_detail", "R13", "\old\Image\2014\gone.png")
        Dim rcd As clsPatRcd = PatRcd("P13")
        Dim dv As DataView = rcd.dvFetchImage("R13")

        Dim imgList As ImageList = rcd.imgListFetchPicture(dv, bmpPlaceholder)

        Assert.Equal(sDir & "\R13.png", dv(0)("imgDtl_path"))
        ' Thumbnails are 72x72 even though the source picture is 100x50.
        Assert.Equal(New Size(72, 72), imgList.ImageSize)
        Assert.Equal(Color.Blue.ToArgb, CType(imgList.Images(0), Bitmap).GetPixel(36, 36).ToArgb)
        Assert.Equal(Color.Red.ToArgb, CType(imgList.Images(1), Bitmap).GetPixel(36, 36).ToArgb)

        Dim pb As New PictureBox
        rcd.selectImage(dv(0)("imgDtl_path"), pb)
        ' selectImage loads the file at full size, not the thumbnail.
        Assert.Equal(New Size(100, 50), pb.Image.Size)
    End Sub

    <Fact>
    Public Sub PaymentIsListed()
        Insert("payment", "R10", "Consultation", 150)

        ' The amount 150 reads back as "150.00", with two decimals.
        Assert.Equal({"150.00"}, Values(PatRcd("P10").dvFetchPayment("R10"), "pay_amount"))
    End Sub

    <Fact>
    Public Sub DispensingIsCountedAndFilteredByPrescriptionAndRound()
        Insert("prescription", "R12-P01", "R12", "Ginseng", 9)
        Insert("prescription", "R12-P02", "R12", "Ginger", 6)
        Insert("dispense", "R12-P01", 1, "Ginseng", 9)
        Insert("dispense", "R12-P01", 2, "Ginseng", 9)
        Insert("dispense", "R12-P02", 1, "Ginger", 6)
        Dim rcd As clsPatRcd = PatRcd("P12")

        ' Each prescription of R12 appears once, even though R12-P01 has two dispense rows.
        Assert.Equal({"R12-P01", "R12-P02"}, Values(rcd.dvFetchPresID("R12"), "pres_id"))
        Assert.Equal(3, rcd.dvFetchDispensing("R12").Count)
        ' Only R12-P01's two rounds remain; R12-P02's round 1 is excluded.
        Assert.Equal({"1", "2"}, Values(rcd.dvFilterDispensePres("R12-P01"), "dispense_no"))
        Assert.Equal(2, rcd.iCountDispense("R12-P01"))
        ' Filtering by prescription and round leaves only round 2 of R12-P01.
        Assert.Equal({"2"}, Values(rcd.dvFilterDispensing("R12-P01", 2), "dispense_no"))
    End Sub

    <Fact>
    Public Sub RePrintLogIsListedPerReportTypeAndCounted()
        Dim rcd As clsPatRcd = PatRcd("P11")
        Dim frm As New Form
        Dim grd As New DataGridView With {.AllowUserToAddRows = False}
        Dim cmb As New ComboBox
        Dim lbl As New Label
        ' A ComboBox fills its items from a data source only once it has a BindingContext, which
        ' the form supplies.
        frm.Controls.AddRange({grd, cmb, lbl})

        ' This is the first print of report type 2 for R11, so its stored count is 1, as the next
        ' line checks.
        Assert.True(rcd.insertPrintReport("2", "R11", "陳護士", "陈护士", "Nurse Chan"))
        Assert.Equal("1", New clsDB().sExReader(New clsSQL().fetchMaxRptCount("2", "R11"), "MAXCount"))
        rcd.refreshPrint("R11", grd, cmb)
        ' Called twice to show that a second refresh keeps exactly three columns, since addColumn
        ' replaces a column with the same data property.
        rcd.refreshPrint("R11", grd, cmb)

        Assert.Equal({"rptType_id", "printRpt_dt", "printRpt_staff"}, grd.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DataPropertyName))
        ' One entry per report type row; item 1 shows the English name because the record's
        ' language is "en".
        Assert.Equal(3, cmb.Items.Count)
        Assert.Equal("Sick leave certificate", cmb.GetItemText(cmb.Items(1)))

        Assert.True(rcd.insertPrintReport("2", "R11", "陳護士", "陈护士", "Nurse Chan"))
        Assert.Equal("2", New clsDB().sExReader(New clsSQL().fetchMaxRptCount("2", "R11"), "MAXCount"))
        ' Reloads after the second insert, so the selected report's total becomes 2.
        rcd.reloadPrint()
        cmb.SelectedIndex = 1
        rcd.selectPrint(cmb.SelectedValue, lbl)
        Assert.Equal("2", lbl.Text)
        ' Report type 1 has no prints for R11, so its total reads "0".
        rcd.selectPrint(1, lbl)
        Assert.Equal("0", lbl.Text)
    End Sub

    <Fact>
    Public Sub ContactsComboListsThePatientFirstThenTheContacts()
        ' An English name of Nothing is stored as NULL; the log check below shows that reading it
        ' back logs no error.
        InsertPatient("P14", "黃小明", Nothing, "M")
        Insert("patient_contact", "P14", "P15", "黃太", "黄太", "Mrs Wong", "妻子")
        Dim frm As New Form
        Dim cmb As New ComboBox
        frm.Controls.Add(cmb)
        Dim rcd As clsPatRcd = PatRcd("P14")

        Dim lLog As Long = LogLength()
        rcd.refreshPatInfo(New Label, New Label)
        rcd.RefreshPatContact("P14", cmb)

        Assert.Equal(lLog, LogLength())
        ' The patient's own name comes first, then each contact shown as name and relation.
        Assert.Equal({"黃小明", "黃太 (妻子)"}, cmb.Items.Cast(Of Object).Select(Function(i) cmb.GetItemText(i)))
        cmb.SelectedIndex = 1
        ' Each contact's value is the contact's own patient id.
        Assert.Equal("P15", cmb.SelectedValue)
    End Sub

    <Fact>
    Public Sub YearComboRunsFromTheEarliestRecordToThisYear()
        Insert("registration", "R16", "P16", "2024-07-01", 4)
        Dim cmb As New ComboBox

        PatRcd("P16").RefreshCmbYear("P16", cmb)
        ' The range runs from 2024 up to and including the current year, so its count is Now.Year
        ' - 2023.
        Assert.Equal(Enumerable.Range(2024, Now.Year - 2023), cmb.Items.Cast(Of Integer))

        cmb.Items.Clear()
        PatRcd("P99").RefreshCmbYear("P99", cmb)
        ' With no registrations, only the current year is listed.
        Assert.Equal({Now.Year}, cmb.Items.Cast(Of Integer))
    End Sub

    <Fact>
    Public Sub RegistrationStatusIsReadOr9WithoutRegistration()
        Insert("registration", "R17", "P17", "2025-03-03", 6)

        Assert.Equal(6, PatRcd("P17").getPrePatientStatus("R17"))
        ' A registration that does not exist gives 9.
        Assert.Equal(9, PatRcd("P17").getPrePatientStatus("R99"))
    End Sub

    <Fact>
    Public Sub DisposeReleasesTheRecordWithoutError()
        Dim rcd As clsPatRcd = PatRcd("P18")
        rcd.dvFetchPrescription("R18")
        Dim lLog As Long = LogLength()

        rcd.Dispose()

        ' Dispose after a fetch must add nothing to the error log.
        Assert.Equal(lLog, LogLength())
    End Sub

    <Fact>
    Public Sub FailingQueryIsLoggedAndItsTransactionRolledBack()
        Dim lLog As Long = LogLength()

        ' The constructor runs the query at once; the bad column is logged, and the view stays
        ' empty instead of throwing.
        Assert.Equal(0, New clsDB(Cmd("SELECT no_such_column FROM registration")).DataView.Count)
        Assert.True(LogLength() > lLog)

        ' Both statements run in one transaction. The first insert succeeds and the second fails,
        ' so the call returns False, and the next line expects the massage row not to remain.
        Assert.False(New clsDB().bExNonQuery(Cmd("INSERT INTO massage VALUES (@p0, @p1, @p2); INSERT INTO no_such_table VALUES (@p2)", "R19", "Back", 10), True, "", "tcma"))
        Assert.Equal(0, PatRcd("P19").dvFetchMassage("R19").Count)
    End Sub
End Class
