' Gathers one patient's record data for the record screens. It covers the name and visit count,
' the registration list, and each registration's consultation, prescription, acupoint, massage,
' picture, payment, dispensing and re-print details, mostly as DataViews loaded through clsDB with
' SQL built by clsSQL. PatID and DecryptCode must be set before the patient queries run, and
' msLang (tc, sc or en) picks names, captions and placeholder text. Several fetch methods keep
' their clsDB in a field, so the matching filter and count methods act on the last fetched result
' and must come after that fetch. Most failures are caught and logged through clsErrorLog, and an
' empty string, False or Nothing is returned instead.
Imports DLL_Connection
Imports DLL_SQL
Imports DLL_Error_Log
Imports DLL_Others
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports DLL_Others.clsOther
Imports System.Drawing.Imaging
Imports System.Reflection

Public Class clsPatRcd
    Private EL As New clsErrorLog
    Private clsOthers As New clsOther
    Private clsSQL As New clsSQL
    ''' <summary>
    ''' Used by insertPrintReport for its read and insert; refreshRcdList declares a local of the
    ''' same name and leaves this field alone.
    ''' </summary>
    Private dbPatRcd As New clsDB
    ''' <summary>
    ''' dbPres, dbAcu, dbDispense, dbPrint and dbMassage are replaced by their fetch methods, and
    ''' the filter, count and select methods then work on whatever the last fetch loaded.
    ''' </summary>
    Private dbPres As New clsDB
    Private dbAcu As New clsDB
    Private dbDispense As New clsDB
    Private dbPrint As New clsDB
    Private dbPatContact As New clsDB
    Private dbYear As New clsDB
    Private dbDay As New clsDB
    Private dbMassage As New clsDB
    Private msDBType As String

    Private sPatID As String = ""
    ''' <summary>
    ''' Set by refreshPatInfo and later shown as the patient's own entry at the top of the
    ''' RefreshPatContact combo, so refreshPatInfo has to run first for that entry to carry a name.
    ''' </summary>
    Private sPatName As String = ""
    Private sDecryptCode As String
    ''' <summary>
    ''' The three packing values keep these defaults until fetchPackageSetting or the property
    ''' setters change them.
    ''' </summary>
    Private bPackInstalled As Boolean = False
    Private iPackPerTime As Integer = 0
    Private dblPackWeight As Double = 0

    ''' <summary>
    ''' Language code compared with "en", "sc" and "tc"; any other value falls back to the
    ''' Traditional Chinese branches.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As Integer = 0

    Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
    End Sub

    Public Property PatID() As String
        Get
            Return sPatID
        End Get
        Set(ByVal value As String)
            sPatID = value
        End Set
    End Property

    ''' <summary>
    ''' Used as the AES_Decrypt key for the name columns and passed into the patient and
    ''' consultation queries.
    ''' </summary>
    Public Property DecryptCode() As String
        Get
            Return sDecryptCode
        End Get
        Set(ByVal value As String)
            sDecryptCode = value
        End Set
    End Property

    Public Property PackInstalled() As Boolean
        Get
            Return bPackInstalled
        End Get
        Set(ByVal value As Boolean)
            bPackInstalled = value
        End Set
    End Property
    Public Property PackPerTime() As Integer
        Get
            Return iPackPerTime
        End Get
        Set(ByVal value As Integer)
            iPackPerTime = value
        End Set
    End Property
    Public Property PackWeight() As Double
        Get
            Return dblPackWeight
        End Get
        Set(ByVal value As Double)
            dblPackWeight = value
        End Set
    End Property

    ''' <summary>
    ''' Releases every clsDB held in a field; the exception handler covers the whole sequence of
    ''' calls.
    ''' </summary>
    Public Sub Dispose()
        Try
            dbAcu.Dispose()
            dbDispense.Dispose()
            dbPatRcd.Dispose()
            dbPres.Dispose()
            dbPrint.Dispose()
            dbPatContact.Dispose()
            dbYear.Dispose()
            dbDay.Dispose()
            dbMassage.Dispose()
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every general-setting row and copies only the three packing settings by name. Other
    ''' names are ignored, and a missing setting keeps its earlier value.
    ''' </summary>
    Public Sub fetchPackageSetting()
        Dim dbGenSet As clsDB = Nothing
        Try
            dbGenSet = New clsDB(clsSQL.fetchGeneralSetting)

            With dbGenSet.DataView
                For a = 0 To .Count - 1
                    Select Case .Item(a)("genSet_name").ToString
                        Case "packing_machine_installed"
                            ' genSet_val is converted implicitly to the field's type. A value that
                            ' cannot convert throws, and the loop stops with later rows unread.
                            bPackInstalled = .Item(a)("genSet_val")
                        Case "packing_per_time"
                            iPackPerTime = .Item(a)("genSet_val")
                        Case "packing_weight_per_pack"
                            dblPackWeight = .Item(a)("genSet_val")
                    End Select
                Next
            End With
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

#Region "Patient Record - Patient Info "
    ''' <summary>
    ''' Shows the patient's name and visit count on the two labels and returns pat_sex from the
    ''' first row. It returns "" when no patient row matches or anything fails.
    ''' </summary>
    Public Function refreshPatInfo(pPatNamelbl As Label, pVisitCountlbl As Label, Optional sDBType As String = "0") As String
        Dim dbPatInfo As clsDB
        Dim sPatName As String = ""

        Try
            dbPatInfo = New clsDB(clsSQL.fetchPatInfo(sPatID, sDecryptCode))

            If dbPatInfo.DataView.Count = 0 Then

                Return ""
            Else

                With dbPatInfo.DataView

                    For a = 0 To .Count - 1

                        If sDBType = "0" Then
                            ' With sDBType "0", the names are stored encrypted, so the decrypted
                            ' text is written back into the view's rows before any name is picked.
                            .Item(a)("pat_chi_name") = clsOthers.AES_Decrypt(.Item(a)("pat_chi_name").ToString.Trim, sDecryptCode)
                            .Item(a)("pat_eng_name") = clsOthers.AES_Decrypt(.Item(a)("pat_eng_name").ToString.Trim, sDecryptCode)
                        End If

                        Select Case msLang
                            Case "en"
                                ' English prefers the English name and falls back to the Chinese
                                ' one when it is blank; the other languages do the reverse.
                                sPatName = IIf(Not String.IsNullOrEmpty(.Item(a)("pat_eng_name").ToString.Trim), .Item(a)("pat_eng_name").ToString.Trim, .Item(a)("pat_chi_name").ToString.Trim)
                            Case Else
                                'chi, sc
                                sPatName = IIf(Not String.IsNullOrEmpty(.Item(a)("pat_chi_name").ToString.Trim), .Item(a)("pat_chi_name").ToString.Trim, .Item(a)("pat_eng_name").ToString.Trim)
                        End Select
                        ' The field ends up holding the name chosen from the last row, while the
                        ' label pairs that name with the first row's pat_id.
                        Me.sPatName = sPatName
                    Next

                    ' Renders as "NAME (ID)".
                    pPatNamelbl.Text = sPatName & " (" & .Item(0)("pat_id").ToString & ")"

                    Dim dbNum As New clsDB(clsSQL.fetchVisitedCount(.Item(0)("pat_id").ToString))

                    ' Reads the first row of a separate count query; if that query returns no
                    ' rows, the exception is logged and "" is returned.
                    pVisitCountlbl.Text = dbNum.DataTable.Rows(0)("visited_count").ToString

                    Return .Item(0)("pat_sex").ToString
                End With
            End If
        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try
    End Function
#End Region

#Region "Patient Record - Record List"
    ''' <summary>
    ''' Returns the patient's registrations, optionally narrowed by psFilter. An empty result gets
    ''' one placeholder row so the list never appears blank.
    ''' </summary>
    Public Function refreshRcdList(Optional ByVal pbRedispMode As Boolean = False, Optional psFilter As String = "") As DataView
        Dim dbPatRcd As clsDB = Nothing

        Try
            dbPatRcd = New clsDB(clsSQL.fetchPatRcd(sPatID, psFilter))

            If dbPatRcd.DataView.Count = 0 Then
                ' The placeholder puts "no record" text in the reg_dt column in the current
                ' language.
                Dim drNewRow As DataRow = dbPatRcd.DataTable.NewRow
                Select Case msLang
                    Case "sc"
                        drNewRow.Item("reg_dt") = "没有纪录"
                    Case "en"
                        drNewRow.Item("reg_dt") = "No record"
                    Case Else
                        drNewRow.Item("reg_dt") = "沒有紀錄"
                End Select
                ' An empty reg_id marks the placeholder, so callers can tell it from a real
                ' registration.
                drNewRow.Item("reg_id") = ""
                dbPatRcd.DataTable.Rows.Add(drNewRow)
            End If

            Return dbPatRcd.DataView

        Catch ex As Exception
            EL.errLog(ex)
            Return Nothing
        End Try
    End Function

#Region "Patient Record - Record List (Consultation)"

    Public Function dvFetchConsultation(psRegID As String) As DataView
        Dim dbCon As New clsDB(clsSQL.fetchConsultation(psRegID, sDecryptCode))
        Return dbCon.DataView
    End Function
#End Region

#Region "Patient Record - Record List (Prescription)"

    Public Function dvFetchPrescription(psRegID As String) As DataView

        ' Replaces dbPres so dvFilterPrescription and iCountPrescription work on this
        ' registration's prescriptions.
        dbPres = New clsDB(clsSQL.fetchPrescription(psRegID))
        Return dbPres.DataView
    End Function

    Public Function iCountPrescription(psRegID As String) As Integer
        ' The count comes from the COUNTPres column of a separate query, not from the loaded view.
        Return dbPres.sExReader(clsSQL.countPrescription(psRegID), "COUNTPres")
    End Function

    Public Function dvFilterPrescription(piPresNo As Integer) As DataView
        ' The number is padded to two digits, so 3 gives the filter "pres_id LIKE '%-P03'" and
        ' matches ids ending in -P03. Numbers of three or more digits are not padded.
        dbPres.DataView.RowFilter = "pres_id LIKE '%-P" & piPresNo.ToString.PadLeft(2, "0") & "'"
        Return dbPres.DataView
    End Function
#End Region

#Region "Patient Record - Record List (Acupoint)"

    Public Function dvFetchAcupoint(psRegID As String) As DataView
        dbAcu = New clsDB(clsSQL.fetchAcupointDetail(psRegID))
        Return dbAcu.DataView
    End Function
    Public Function dvFilterAcupoint(piAcuNo As Integer) As DataView
        ' Same suffix match as prescriptions: 7 gives "acup_id LIKE '%-A07'".
        dbAcu.DataView.RowFilter = "acup_id LIKE '%-A" & piAcuNo.ToString.PadLeft(2, "0") & "'"
        Return dbAcu.DataView
    End Function

    Public Function iCountAcupoint(psRegID As String) As Integer
        Return dbAcu.sExReader(clsSQL.countAcupoint(psRegID), "COUNTAcup")
    End Function

#End Region

#Region "Patient Record - Record List (Massage)"

    Public Function dvFetchMassage(psRegID As String) As DataView

        ' Kept in dbMassage, which Dispose releases along with the others.
        dbMassage = New clsDB(clsSQL.fetchMassage(psRegID))
        Return dbMassage.DataView

    End Function

#End Region

#Region "Patient Record - Record List (Picture)"

    Public Function dvFetchImage(psRegID As String) As DataView
        Dim dbImg As New clsDB(clsSQL.fetchImage(psRegID))

        Return dbImg.DataView
    End Function

    ''' <summary>
    ''' GetThumbnailImage requires an abort delegate; returning False means the thumbnail is never
    ''' cancelled.
    ''' </summary>
    Public Function ThumbnailCallback() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds a 72 by 72 thumbnail per picture row, keyed "Img 0", "Img 1" and so on by row index.
    ''' A missing file gets resourceImage instead, so list indexes always line up with the rows.
    ''' </summary>
    Public Function imgListFetchPicture(pdv As DataView, resourceImage As Image) As ImageList
        Dim imgList As New ImageList()
        Dim imgPic As Image = Nothing
        Dim frameSize As Integer = 72

        Dim sTempPath As String = ""

        Try
            For a = 0 To pdv.Count - 1

                '2014(332)R0006
                sTempPath = pdv.Item(a)("imgDtl_path").ToString.Trim

                ' When the stored path is missing, the part from "Image\" onward is kept and
                ' placed under the configured root, so "X:\Old\Image\a.jpg" becomes root &
                ' "\Image\a.jpg". Without "\Image\" in the path, LastIndexOf gives -1, so the
                ' whole path is appended. IIf evaluates both arguments, so sFilePath is read for
                ' every row.
                sTempPath = IIf(File.Exists(sTempPath), sTempPath, sFilePath() & "\" & sTempPath.Substring(sTempPath.LastIndexOf("\Image\") + 1))
                ' The resolved path is written back into the row, so later use of the row, such as
                ' selectImage, gets the working location.
                pdv.Item(a)("imgDtl_path") = sTempPath

                If File.Exists(sTempPath) Then
                    ' The stream and the full-size picture are released even when the file is not
                    ' an image. The thumbnail is a separate image, so the list keeps it.
                    Using fs As New FileStream(sTempPath, FileMode.Open, FileAccess.Read)
                        Using imgFull As Image = Image.FromStream(fs)
                            Dim myCallback As New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
                            ' The thumbnail is forced to a 72 by 72 square whatever the picture's
                            ' proportions.
                            imgPic = imgFull.GetThumbnailImage(frameSize, frameSize, myCallback, IntPtr.Zero)
                        End Using
                    End Using

                    imgList.ImageSize = New Size(frameSize, frameSize)
                    imgList.Images.Add("Img " & a, imgPic)
                Else
                    imgList.ImageSize = New Size(frameSize, frameSize)

                    imgList.Images.Add("Img " & a, resourceImage)
                End If

            Next

            Return imgList
        Catch ex As Exception
            EL.errLog(ex)
            Return Nothing
        End Try
    End Function

    Public Sub selectImage(psImgPath As String, pbImg As PictureBox)
        ' Shows the chosen picture enlarged in the preview box.
        Dim imgPic As Image = Nothing
        Try
            ' An image needs its stream for as long as it lives, so the box gets a copy made
            ' before the stream is closed.
            Using fs As New FileStream(psImgPath, FileMode.Open, FileAccess.Read)
                Using imgSrc As Image = Image.FromStream(fs)
                    imgPic = New Bitmap(imgSrc)
                End Using
            End Using

            pbImg.Image = imgPic
        Catch ex As Exception
            EL.errLog(ex)
        End Try

    End Sub

#End Region

#Region "Patient Record - Record List (Payment)"

    Public Function dvFetchPayment(psRegID As String) As DataView
        Dim dbPayment As New clsDB(clsSQL.fetchPayment(psRegID))
        Return dbPayment.DataView
    End Function
#End Region

#Region "Patient Record - Record List (Dispense)"

    ''' <summary>
    ''' Returns the prescriptions that have dispensing records, separately from dvFetchDispensing,
    ''' which keeps its rows in dbDispense for the filters.
    ''' </summary>
    Public Function dvFetchPresID(psRegID As String) As DataView
        Dim dbPresID As New clsDB(clsSQL.fetchDispensePres(psRegID))

        Return dbPresID.DataView
    End Function

    Public Function dvFetchDispensing(psRegID As String) As DataView

        dbDispense = New clsDB(clsSQL.fetchDispense(psRegID))

        Return dbDispense.DataView
    End Function

    Public Function dvFilterDispensePres(psPresID As String) As DataView

        ' Exact match on the prescription id; the filter replaces any earlier one on the same
        ' view.
        dbDispense.DataView.RowFilter = "pres_id = '" & psPresID & "'"

        Return dbDispense.DataView
    End Function

    Public Function iCountDispense(psPresID As String) As Integer
        ' Counted by a separate query read from the COUNTDispense column.
        Return dbDispense.sExReader(clsSQL.countDispense(psPresID), "COUNTDispense")
    End Function

    Public Function dvFilterDispensing(psPresID As String, piDisNo As Integer) As DataView


        ' For "R1-P01" and 2, the filter is "pres_id = 'R1-P01' AND dispense_no = 2".
        dbDispense.DataView.RowFilter = "pres_id = '" & psPresID & "' AND dispense_no = " & piDisNo

        Return dbDispense.DataView
    End Function

#End Region

#Region "Patient Record - Record List (Re-Print)"
    ''' <summary>
    ''' Loads the print log into the grid with language-specific captions and fills the report-type
    ''' combo. dbPrint then holds the log for selectPrint and reloadPrint.
    ''' </summary>
    Public Sub refreshPrint(psRegID As String, pgrdPrintLog As DataGridView, pcmbPrintRpt As ComboBox)
        Dim dbPrintRpt As clsDB

        Try

            dbPrint = New clsDB(clsSQL.fetchPrint(psRegID))

            ' The grid is detached before the columns are added, and then bound again to the new
            ' view.
            pgrdPrintLog.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOthers.addColumn(pgrdPrintLog, "", "rptType_id", 0, Nothing, False, True, 1, Nothing, 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "列印日期", "printRpt_dt", 200, Nothing, True, True, 0, "yyyy/MM/dd HH:mm", 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "列印職員", "printRpt_staff", 200, Nothing, True, True, 0, Nothing, 16, Nothing)
                Case "sc"
                    clsOthers.addColumn(pgrdPrintLog, "", "rptType_id", 0, Nothing, False, True, 1, Nothing, 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "列印日期", "printRpt_dt", 200, Nothing, True, True, 0, "yyyy/MM/dd HH:mm", 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "列印职员", "printRpt_staff", 200, Nothing, True, True, 0, Nothing, 16, Nothing)
                Case "en"
                    clsOthers.addColumn(pgrdPrintLog, "", "rptType_id", 0, Nothing, False, True, 1, Nothing, 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "Date", "printRpt_dt", 200, Nothing, True, True, 0, "yyyy/MM/dd HH:mm", 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "Staff", "printRpt_staff", 200, Nothing, True, True, 0, Nothing, 16, Nothing)
                ' Unknown languages get the same Traditional Chinese captions as "tc".
                Case Else
                    clsOthers.addColumn(pgrdPrintLog, "", "rptType_id", 0, Nothing, False, True, 1, Nothing, 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "列印日期", "printRpt_dt", 200, Nothing, True, True, 0, "yyyy/MM/dd HH:mm", 16, Nothing)
                    clsOthers.addColumn(pgrdPrintLog, "列印職員", "printRpt_staff", 200, Nothing, True, True, 0, Nothing, 16, Nothing)
            End Select

            pgrdPrintLog.DataSource = dbPrint.DataView

            dbPrintRpt = New clsDB(clsSQL.ucConsultation_RefreshRptList)

            ' The display column name is built from the language code, for example
            ' "rptType_name_en", so the report list must have a name column for each code in use.
            pcmbPrintRpt.DisplayMember = "rptType_name_" & msLang
            pcmbPrintRpt.ValueMember = "rptType_id"
            pcmbPrintRpt.DataSource = dbPrintRpt.DataTable

        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    Public Sub reloadPrint()
        ' Acts on the print log loaded by the last refreshPrint.
        dbPrint.updateDataSet()
    End Sub

    Public Sub selectPrint(psRptVal As String, lblPrintTot As Label)
        Try

            ' An empty value leaves the previous filter and total untouched.
            If psRptVal <> "" Then

                ' rptType_id is compared as a number, so psRptVal must be numeric text.
                dbPrint.DataView.RowFilter = "rptType_id = " & psRptVal

                lblPrintTot.Text = dbPrint.DataView.Count

            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a print record numbered one past the highest existing count for this report type and
    ''' registration, and returns the insert's result or False on error.
    ''' </summary>
    Public Function insertPrintReport(psRptTypeID As String, psRegID As String, psStaff_tc As String, psStaff_sc As String, psStaff_en As String) As Boolean
        Dim sMaxCount As String = ""

        Try


            sMaxCount = dbPatRcd.sExReader(clsSQL.fetchMaxRptCount(psRptTypeID, psRegID), "MAXCount")

            ' A numeric maximum is incremented, so "3" becomes "4".
            If sMaxCount <> "" AndAlso Integer.TryParse(sMaxCount, 0) Then
                sMaxCount = CStr(CInt(sMaxCount) + 1)
            Else
                ' With no earlier print or non-numeric text, numbering starts at 1.
                sMaxCount = 1
            End If

            Return dbPatRcd.bExNonQuery(clsSQL.insertPrintReport(psRptTypeID, psRegID, sMaxCount, psStaff_tc, psStaff_sc, psStaff_en), True, "", "tcma")

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Patient Information"

#Region "Patient Record - Patient Information"

#Region "Patient Record - Patient Information (Patient Contact Combobox)"

    ''' <summary>
    ''' Loads the patient's contacts and puts an extra first entry for the patient, whose value is
    ''' psPatNo and whose text is the name saved by refreshPatInfo.
    ''' </summary>
    Public Sub RefreshPatContact(psPatNo As String, ByRef pcmbPatContact As ComboBox)
        dbPatContact = New clsDB(clsSQL.fetchPatContact(psPatNo))
        Dim drNewRow As DataRow = dbPatContact.DataTable.NewRow

        drNewRow.Item("patContact_pat_id") = psPatNo
        drNewRow.Item("patContact_pat_name_" & msLang) = ""
        drNewRow.Item("rel_name") = ""
        drNewRow.Item("pat_id") = psPatNo
        drNewRow.Item("patContact_display") = sPatName

        ' InsertAt 0 makes the patient's own entry the first item of the combo.
        dbPatContact.DataTable.Rows.InsertAt(drNewRow, 0)

        ' Display and value members are set before the data source is bound.
        pcmbPatContact.DisplayMember = "patContact_display"
        pcmbPatContact.ValueMember = "patContact_pat_id"

        pcmbPatContact.DataSource = dbPatContact.DataView
    End Sub

#End Region

#Region "Patient Record - Patient Information (Year Combobox)"
    ''' <summary>
    ''' Returns the year of the earliest consultation, or the current year when there is none or the
    ''' lookup fails.
    ''' </summary>
    Private Function iEarliestRecordYear(psPatNo As String, ByRef pcmbYear As ComboBox) As Integer
        Dim dbYear As New clsDB
        Dim earliestConsultDate As String = ""

        Try
            earliestConsultDate = dbYear.sExReader(clsSQL.fetchEarliestConsultYear(psPatNo), "min_year")
            If earliestConsultDate <> "" Then
                Return CDate(earliestConsultDate).Year
            Else
                Return Now.Year
            End If
        Catch ex As Exception
            EL.errLog(ex)
            Return Now.Year
        End Try
    End Function

    ''' <summary>
    ''' Appends every year from the earliest record year to the current year, inclusive; for example
    ''' 2019 and 2021 give 2019, 2020 and 2021. Existing items are not cleared, and if the earliest
    ''' year is after the current one nothing is added.
    ''' </summary>
    Public Sub RefreshCmbYear(psPatNo As String, pcmbYear As ComboBox)
        Dim iEarliestYear As Integer
        Dim iCurYear As Integer
        Dim iYear As Integer

        Try
            iEarliestYear = iEarliestRecordYear(psPatNo, pcmbYear)
            iCurYear = DateAndTime.Now.Year

            For iYear = iEarliestYear To iCurYear

                pcmbYear.Items.Add(iYear)

            Next

        Catch ex As Exception
            EL.errLog(ex)
        End Try

    End Sub

#End Region

#End Region

#End Region
    ''' <summary>
    ''' Fits currentSize's width-to-height ratio inside newSize, where a negative dimension is left
    ''' free. For 400x200 (ratio 2), 100x100 gives 100x50 and 300x100 gives 200x100. When both
    ''' dimensions are negative, currentSize is returned unchanged.
    ''' </summary>
    Private Function GetAspect(ByVal currentSize As Size, ByVal newSize As Size) As Size
        Try
            If newSize.Width < 0 AndAlso newSize.Height < 0 Then
                Return currentSize
            End If

            Dim ratio As Single = CSng(currentSize.Width) / CSng(currentSize.Height)

            ' Height limits the result when the width would need a taller box than allowed, or
            ' when the width is free; otherwise the height is derived from the width.
            If (newSize.Width / ratio > newSize.Height AndAlso newSize.Height >= 0) OrElse newSize.Width < 0 Then
                newSize.Width = Math.Round(newSize.Height * ratio)
            Else
                newSize.Height = Math.Round(newSize.Width / ratio)
            End If

            Return New Size(newSize.Width, newSize.Height)
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the root folder for pictures from an XML config, or "" when the config lacks Type or
    ''' Source, has an unknown Type, or cannot be read.
    ''' </summary>
    Private Function sFilePath() As String
        Dim dsConfig As New DataSet
        Dim sConfigPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.TCMA\Config"
        Dim sConfigPath_Backup As String = Replace(Assembly.GetExecutingAssembly.Location, "Lib\", "")
        Dim sOutputConfigPath As String = ""

        ' The Config file in the user's Documents folder is used when present. Otherwise, "Lib\"
        ' is removed from the executing assembly's path, the file name is dropped, and "\Config"
        ' is appended.
        If File.Exists(sConfigPath) Then
            sOutputConfigPath = sConfigPath
        Else
            sOutputConfigPath = sConfigPath_Backup.Substring(0, sConfigPath_Backup.LastIndexOf("\")) & "\Config"
        End If

        Dim sPath_Type As String = ""

        Dim sPath_Source As String = ""

        Try

            ' The first table is expected to have name and value columns, with rows named Type and
            ' Source.
            dsConfig.ReadXml(sOutputConfigPath) 'Pass the XML data into the dataset

            If dsConfig.Tables.Count = 0 Then
                Return ""
            End If
            With dsConfig.Tables(0)

                If .Select("name = 'Type'").Length > 0 Then
                    sPath_Type = .Select("name = 'Type'")(0).Item("value").ToString.Trim
                Else
                    Return ""
                End If

                If .Select("name = 'Source'").Length > 0 Then
                    sPath_Source = .Select("name = 'Source'")(0).Item("value").ToString.Trim

                    ' Type is compared numerically. Text that is not a number throws, and the
                    ' handler returns "".
                    Select Case sPath_Type
                        Case 0
                            ' Type 0 drops the last path segment, so "X:\Data\file" gives
                            ' "X:\Data".
                            sPath_Source = sPath_Source.Substring(0, sPath_Source.LastIndexOf("\"))
                            Return sPath_Source
                        Case 1
                            ' Type 1 treats Source as a network share and prefixes it with two
                            ' backslashes.
                            Return "\\" & sPath_Source
                        Case Else
                            Return ""
                    End Select
                Else
                    Return ""
                End If
            End With

        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try
    End Function
    Private Function getPatientStatus(psRegID As String) As String
        Dim dbPatStatus As New clsDB(clsSQL.getPatientRegStatus(psRegID))

        If dbPatStatus.DataTable.Rows.Count > 0 Then

            ' Maps the registration's regStatus_id to a Chinese status label; any other id, or no
            ' rows, gives "".
            Select Case dbPatStatus.DataTable.Select("reg_id = '" & psRegID & "'")(0).Item("regStatus_id")

                Case 4
                    Return "診治中"
                Case 6
                    Return "收費中"
                Case 8
                    Return "配藥中"
                Case 10
                    Return "已取消"
                Case 12
                    Return "取藥中"
                Case 13
                    Return "檢視中"
                Case Else
                    Return ""
            End Select

        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the registration's regStatus_id, or 9 when the query returns no rows.
    ''' </summary>
    Function getPrePatientStatus(psRegID As String) As Integer
        Dim dbPatStatus As New clsDB(clsSQL.getPatientRegStatus(psRegID))

        If dbPatStatus.DataTable.Rows.Count > 0 Then
            Return dbPatStatus.DataTable.Select("reg_id = '" & psRegID & "'")(0).Item("regStatus_id")
        Else
            Return 9
        End If
    End Function
End Class
