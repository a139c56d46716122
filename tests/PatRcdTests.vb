Imports System.Windows.Forms
Imports DLL_Connection
Imports DLL_Patient_Record
Imports DLL_SQL
Imports MySqlConnector
Imports Xunit

Public Class PatRcdTests
    Private Const sKey As String = "k3y"

    Private Sub Exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object)
        Dim cmd As New MySqlCommand(psSQL)
        For a = 0 To pValues.Length - 1
            cmd.Parameters.AddWithValue("@p" & a, pValues(a))
        Next
        Assert.True(New clsDB().bExNonQuery(cmd, False, "", "tcma"))
    End Sub

    Private Function PatRcd(ByVal psPatID As String, Optional ByVal psLang As String = "en") As clsPatRcd
        Return New clsPatRcd(psLang, 0) With {.PatID = psPatID, .DecryptCode = sKey}
    End Function

    <Fact>
    Public Sub RecordListShowsThePatientsRegistrations()
        Exec("INSERT INTO registration VALUES ('R1', 'P1', '2024-03-01 10:00', 4), ('R2', 'P1', '2025-05-02 11:30', 4), ('R3', 'P9', '2025-01-01', 4)")

        Dim dv As DataView = PatRcd("P1").refreshRcdList(, "")

        Assert.Equal({"R2", "R1"}, dv.Cast(Of DataRowView).Select(Function(r) r("reg_id").ToString))
        Assert.Equal("2024-03-01 10:00", dv(1)("reg_dt"))
        Assert.Equal(1, PatRcd("P1").refreshRcdList(, "2024").Count)
    End Sub
    <Fact>
    Public Sub RePrintLogIsListedPerReportTypeAndCounted()
        Dim rcd As clsPatRcd = PatRcd("P11")
        Dim frm As New Form
        Dim grd As New DataGridView With {.AllowUserToAddRows = False}
        Dim cmb As New ComboBox
        Dim lbl As New Label
        frm.Controls.AddRange({grd, cmb, lbl})

        Assert.True(rcd.insertPrintReport("2", "R11", "陳護士", "陈护士", "Nurse Chan"))
        rcd.refreshPrint("R11", grd, cmb)
        rcd.refreshPrint("R11", grd, cmb)

        Assert.Equal({"rptType_id", "printRpt_dt", "printRpt_staff"}, grd.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DataPropertyName))
        Assert.Equal(3, cmb.Items.Count)
        Assert.Equal("Sick leave certificate", cmb.GetItemText(cmb.Items(1)))

        Assert.True(rcd.insertPrintReport("2", "R11", "陳護士", "陈护士", "Nurse Chan"))
        Assert.Equal("2", New clsDB().sExReader(New clsSQL().fetchMaxRptCount("2", "R11"), "MAXCount"))
        rcd.reloadPrint()
        cmb.SelectedIndex = 1
        rcd.selectPrint(cmb.SelectedValue, lbl)
        Assert.Equal("2", lbl.Text)
        rcd.selectPrint(1, lbl)
        Assert.Equal("0", lbl.Text)
    End Sub
End Class
