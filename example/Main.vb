Imports System.Drawing
Imports System.Windows.Forms
Imports DLL_Patient_Record

''' <summary>
''' Example host screen: "Example.exe LANG PATIENT_ID KEY" shows one patient's record through clsPatRcd.
''' </summary>
Module Main
    ''' <summary>
    ''' Set in Main before any handler is attached; every handler and ShowRecord reach the record
    ''' through it.
    ''' </summary>
    Private rcd As clsPatRcd
    Private pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
    ''' <summary>
    ''' Module fields are set in declaration order, so pnl must stay above these lines. Add puts
    ''' each control into pnl as it is made, which fixes the panel's flow order.
    ''' </summary>
    Private lblName As Label = Add(New Label With {.AutoSize = True})
    Private lblVisits As Label = Add(New Label With {.AutoSize = True})
    Private cmbYear As ComboBox = Add(New ComboBox)
    Private cmbContact As ComboBox = Add(New ComboBox)
    Private lstRecord As ListBox = Add(New ListBox With {.DisplayMember = "reg_dt", .ValueMember = "reg_id"})
    ''' <summary>
    ''' Six grids, matched by index to the six views in ShowRecord's dvViews array.
    ''' </summary>
    Private grdViews() As DataGridView = Enumerable.Range(0, 6).Select(Function(a) Add(New DataGridView)).ToArray
    Private lvwPicture As ListView = Add(New ListView)
    Private picImage As PictureBox = Add(New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom})
    Private grdPrint As DataGridView = Add(New DataGridView With {.AllowUserToAddRows = False})
    Private cmbPrintRpt As ComboBox = Add(New ComboBox)
    Private lblPrintTot As Label = Add(New Label)

    Private Function Add(Of T As Control)(ByVal ctl As T) As T
        pnl.Controls.Add(ctl)
        Return ctl
    End Function

    Sub Main(ByVal args() As String)
        Dim frm As New Form With {.Text = "Patient Record", .Width = 1000, .Height = 700}

        ' args(0) is the language, args(1) the patient id and args(2) the decryption key. With
        ' fewer than three arguments, this line throws.
        rcd = New clsPatRcd(args(0), 0) With {.PatID = args(1), .DecryptCode = args(2)}
        rcd.fetchPackageSetting()
        frm.Controls.Add(pnl)

        rcd.refreshPatInfo(lblName, lblVisits)
        rcd.RefreshCmbYear(rcd.PatID, cmbYear)
        rcd.RefreshPatContact(rcd.PatID, cmbContact)
        ' The first argument is left at its default, and "" selects all years.
        lstRecord.DataSource = rcd.refreshRcdList(, "")

        AddHandler cmbYear.SelectedIndexChanged, Sub() lstRecord.DataSource = rcd.refreshRcdList(, cmbYear.Text)
        AddHandler lstRecord.SelectedIndexChanged, AddressOf ShowRecord
        ' Tag holds the image path that ShowRecord stored on the item.
        AddHandler lvwPicture.ItemActivate, Sub() rcd.selectImage(lvwPicture.SelectedItems(0).Tag, picImage)
        AddHandler cmbPrintRpt.SelectedIndexChanged, Sub() rcd.selectPrint(cmbPrintRpt.SelectedValue, lblPrintTot)
        ' Called directly because the list was bound before its handler was attached, so the first
        ' record is shown before the form opens.
        ShowRecord()
        Application.Run(frm)
    End Sub

    Private Sub ShowRecord()
        Dim sRegID As String = lstRecord.SelectedValue
        ' The placeholder row of a patient with no registrations has reg_id "", so nothing is
        ' loaded for it.
        If String.IsNullOrEmpty(sRegID) Then Return

        Dim dvViews() As DataView = {rcd.dvFetchConsultation(sRegID), rcd.dvFetchPrescription(sRegID), rcd.dvFetchAcupoint(sRegID),
                                     rcd.dvFetchMassage(sRegID), rcd.dvFetchPayment(sRegID), rcd.dvFetchDispensing(sRegID)}
        For a = 0 To dvViews.Length - 1
            grdViews(a).DataSource = dvViews(a)
        Next

        Dim dvImage As DataView = rcd.dvFetchImage(sRegID)
        lvwPicture.Items.Clear()
        ' Image index a belongs to row a of dvImage, which is why each item below uses its own row
        ' number as its image index.
        lvwPicture.LargeImageList = rcd.imgListFetchPicture(dvImage, New Bitmap(72, 72))
        For a = 0 To dvImage.Count - 1
            lvwPicture.Items.Add(New ListViewItem("", a) With {.Tag = dvImage(a)("imgDtl_path").ToString})
        Next

        rcd.refreshPrint(sRegID, grdPrint, cmbPrintRpt)
    End Sub
End Module
