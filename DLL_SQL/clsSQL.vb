Imports MySqlConnector

''' <summary>
''' The queries of clsPatRcd on the tables of db/tcma.sql, each a command for clsDB with its values
''' bound in order as @p0, @p1, ...
''' </summary>
Public Class clsSQL
    Private Function cmdSQL(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(psSQL)

        For a = 0 To pValues.Length - 1
            ' AddWithValue takes the parameter's type from the .NET value, so the string ids here
            ' are sent as text.
            cmd.Parameters.AddWithValue("@p" & a, pValues(a))
        Next
        Return cmd
    End Function

    Public Function fetchGeneralSetting() As MySqlCommand
        ' Returns every row of general_setting unfiltered; the reader picks settings out by
        ' genSet_name.
        Return cmdSQL("SELECT genSet_name, genSet_val FROM general_setting")
    End Function

    ''' <summary>
    ''' The names come back as stored, for clsPatRcd to decrypt with the key.
    ''' </summary>
    Public Function fetchPatInfo(ByVal psPatID As String, ByVal psKey As String) As MySqlCommand
        ' The names are selected without AES_DECRYPT, so they arrive still in their stored base64
        ' form, which is the form clsOther.AES_Decrypt takes.
        Return cmdSQL("SELECT pat_id, pat_chi_name, pat_eng_name, pat_sex FROM patient WHERE pat_id = @p0", psPatID)
    End Function

    Public Function fetchVisitedCount(ByVal psPatID As String) As MySqlCommand
        ' COUNT(*) always yields one row, so a patient with no registrations reads as 0 rather
        ' than as no row.
        Return cmdSQL("SELECT COUNT(*) AS visited_count FROM registration WHERE pat_id = @p0", psPatID)
    End Function

    ''' <summary>
    ''' The patient's registrations, newest first, in the year psYear ("" for all years).
    ''' </summary>
    Public Function fetchPatRcd(ByVal psPatID As String, ByVal psYear As String) As MySqlCommand
        ' When psYear is "", the test @p1 = '' is true for every row and the year filter drops
        ' out; "2024" keeps only registrations of 2024. The formatted reg_dt runs from year to
        ' minute, so its text sorts in the same order as the date itself.
        Return cmdSQL("SELECT reg_id, DATE_FORMAT(reg_dt, '%Y-%m-%d %H:%i') AS reg_dt FROM registration " &
                      "WHERE pat_id = @p0 AND (@p1 = '' OR YEAR(reg_dt) = @p1) ORDER BY reg_dt DESC", psPatID, psYear)
    End Function

    Public Function fetchConsultation(ByVal psRegID As String, ByVal psKey As String) As MySqlCommand
        ' The names are decrypted in the server. FROM_BASE64 undoes the storage encoding,
        ' AES_DECRYPT uses the key bound to @p1, and CONVERT ... USING utf8mb4 turns the binary
        ' result into text. The joins go from registration to patient, so only the registration id
        ' is needed.
        Return cmdSQL("SELECT c.reg_id, CONVERT(AES_DECRYPT(FROM_BASE64(p.pat_chi_name), @p1) USING utf8mb4) AS pat_chi_name, " &
                      "CONVERT(AES_DECRYPT(FROM_BASE64(p.pat_eng_name), @p1) USING utf8mb4) AS pat_eng_name, c.con_complaint, c.con_diagnosis " &
                      "FROM consultation c JOIN registration r ON r.reg_id = c.reg_id JOIN patient p ON p.pat_id = r.pat_id " &
                      "WHERE c.reg_id = @p0", psRegID, psKey)
    End Function

    Public Function fetchPrescription(ByVal psRegID As String) As MySqlCommand
        ' One prescription id spans several rows, one per herb; ordering by pres_id keeps each
        ' prescription's herbs together.
        Return cmdSQL("SELECT pres_id, herb_name, pres_gram FROM prescription WHERE reg_id = @p0 ORDER BY pres_id", psRegID)
    End Function

    Public Function countPrescription(ByVal psRegID As String) As MySqlCommand
        ' DISTINCT counts prescriptions rather than herb rows, so rows for P01, P01 and P02 count
        ' as 2.
        Return cmdSQL("SELECT COUNT(DISTINCT pres_id) AS COUNTPres FROM prescription WHERE reg_id = @p0", psRegID)
    End Function

    Public Function fetchAcupointDetail(ByVal psRegID As String) As MySqlCommand
        ' As with prescriptions, one acup_id can span several rows.
        Return cmdSQL("SELECT acup_id, acup_name FROM acupoint WHERE reg_id = @p0 ORDER BY acup_id", psRegID)
    End Function

    Public Function countAcupoint(ByVal psRegID As String) As MySqlCommand
        ' DISTINCT counts point groups, not rows: A01, A02, A02 give 2.
        Return cmdSQL("SELECT COUNT(DISTINCT acup_id) AS COUNTAcup FROM acupoint WHERE reg_id = @p0", psRegID)
    End Function

    Public Function fetchMassage(ByVal psRegID As String) As MySqlCommand
        Return cmdSQL("SELECT massage_part, massage_min FROM massage WHERE reg_id = @p0", psRegID)
    End Function

    Public Function fetchImage(ByVal psRegID As String) As MySqlCommand
        ' Rows hold file paths, not image data.
        Return cmdSQL("SELECT imgDtl_path FROM image_detail WHERE reg_id = @p0", psRegID)
    End Function

    Public Function fetchPayment(ByVal psRegID As String) As MySqlCommand
        Return cmdSQL("SELECT pay_item, pay_amount FROM payment WHERE reg_id = @p0", psRegID)
    End Function

    Public Function fetchDispensePres(ByVal psRegID As String) As MySqlCommand
        ' Gives one row per prescription of the registration, without its herb rows.
        Return cmdSQL("SELECT DISTINCT pres_id FROM prescription WHERE reg_id = @p0 ORDER BY pres_id", psRegID)
    End Function

    Public Function fetchDispense(ByVal psRegID As String) As MySqlCommand
        ' Dispense rows carry no registration id, so the subquery goes through prescription.
        ' Ordering by prescription and then round keeps each prescription's rounds together.
        Return cmdSQL("SELECT pres_id, dispense_no, herb_name, dispense_gram FROM dispense " &
                      "WHERE pres_id IN (SELECT pres_id FROM prescription WHERE reg_id = @p0) ORDER BY pres_id, dispense_no", psRegID)
    End Function

    ''' <summary>
    ''' The number of dispensing rounds of one prescription.
    ''' </summary>
    Public Function countDispense(ByVal psPresID As String) As MySqlCommand
        ' DISTINCT dispense_no counts rounds, not the herb rows within a round.
        Return cmdSQL("SELECT COUNT(DISTINCT dispense_no) AS COUNTDispense FROM dispense WHERE pres_id = @p0", psPresID)
    End Function

    Public Function fetchPrint(ByVal psRegID As String) As MySqlCommand
        ' Only the traditional-Chinese staff name is read, renamed printRpt_staff; the sc and en
        ' columns filled by insertPrintReport are not selected.
        Return cmdSQL("SELECT rptType_id, printRpt_dt, printRpt_staff_tc AS printRpt_staff FROM print_report WHERE reg_id = @p0 ORDER BY printRpt_dt", psRegID)
    End Function

    Public Function ucConsultation_RefreshRptList() As MySqlCommand
        ' All three language names come back, and the caller chooses which one to show.
        Return cmdSQL("SELECT rptType_id, rptType_name_tc, rptType_name_sc, rptType_name_en FROM report_type ORDER BY rptType_id")
    End Function

    Public Function fetchMaxRptCount(ByVal psRptTypeID As String, ByVal psRegID As String) As MySqlCommand
        ' MAX over no matching rows still gives one row, holding NULL, which sExReader returns as
        ' "".
        Return cmdSQL("SELECT MAX(printRpt_count) AS MAXCount FROM print_report WHERE rptType_id = @p0 AND reg_id = @p1", psRptTypeID, psRegID)
    End Function

    Public Function insertPrintReport(ByVal psRptTypeID As String, ByVal psRegID As String, ByVal psCount As String,
                                      ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As MySqlCommand
        ' printRpt_count is whatever the caller passes, and printRpt_dt comes from the server
        ' clock through NOW().
        Return cmdSQL("INSERT INTO print_report (rptType_id, reg_id, printRpt_count, printRpt_staff_tc, printRpt_staff_sc, printRpt_staff_en, printRpt_dt) " &
                      "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, NOW())", psRptTypeID, psRegID, psCount, psStaff_tc, psStaff_sc, psStaff_en)
    End Function

    Public Function fetchPatContact(ByVal psPatID As String) As MySqlCommand
        ' patContact_display puts the traditional-Chinese name and the relation together as "name
        ' (relation)". CONCAT gives NULL if either part is NULL.
        Return cmdSQL("SELECT patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, rel_name, pat_id, " &
                      "CONCAT(patContact_pat_name_tc, ' (', rel_name, ')') AS patContact_display FROM patient_contact WHERE pat_id = @p0", psPatID)
    End Function

    ''' <summary>
    ''' The first registration date of the patient, NULL when there is none.
    ''' </summary>
    Public Function fetchEarliestConsultYear(ByVal psPatID As String) As MySqlCommand
        ' Despite the alias min_year, the full earliest datetime is returned. With no
        ' registrations there is still one row, holding NULL.
        Return cmdSQL("SELECT MIN(reg_dt) AS min_year FROM registration WHERE pat_id = @p0", psPatID)
    End Function

    Public Function getPatientRegStatus(ByVal psRegID As String) As MySqlCommand
        Return cmdSQL("SELECT reg_id, regStatus_id FROM registration WHERE reg_id = @p0", psRegID)
    End Function
End Class
