Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports DLL_Error_Log

Public Class clsOther
    Private EL As New clsErrorLog

    ''' <summary>
    ''' Undoes MariaDB's AES_ENCRYPT(text, key) stored as base64: AES-128-ECB with PKCS7 padding, the
    ''' key folded into 16 bytes by XOR. A name never stored (NULL, read as "") gives "", and so does an error.
    ''' </summary>
    Public Function AES_Decrypt(ByVal psText As String, ByVal psKey As String) As String
        Dim bKey(15) As Byte

        If psText = "" Then Return ""

        Try
            Dim bKeyText() As Byte = Encoding.UTF8.GetBytes(psKey)
            For a = 0 To bKeyText.Length - 1
                bKey(a Mod 16) = bKey(a Mod 16) Xor bKeyText(a)
            Next

            Using aesAlg As Aes = Aes.Create()
                aesAlg.Mode = CipherMode.ECB
                aesAlg.Padding = PaddingMode.PKCS7
                aesAlg.Key = bKey

                Dim bCipher() As Byte = Convert.FromBase64String(psText)
                Return Encoding.UTF8.GetString(aesAlg.CreateDecryptor().TransformFinalBlock(bCipher, 0, bCipher.Length))
            End Using
        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Puts a text column bound to psDataProperty on the grid, replacing one already there for the
    ''' same data property. The font is the grid's font family at the given size and style.
    ''' </summary>
    Public Sub addColumn(ByVal pGrid As DataGridView, ByVal psHeader As String, ByVal psDataProperty As String, ByVal piWidth As Integer,
                         ByVal pAlignment As DataGridViewContentAlignment, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean,
                         ByVal pSortMode As DataGridViewColumnSortMode, ByVal psFormat As String, ByVal psngFontSize As Single,
                         ByVal pFontStyle As FontStyle)
        Dim col As New DataGridViewTextBoxColumn

        If pGrid.Columns.Contains(psDataProperty) Then pGrid.Columns.Remove(psDataProperty)

        col.Name = psDataProperty
        col.HeaderText = psHeader
        col.DataPropertyName = psDataProperty
        ' A grid column is never narrower than its MinimumWidth, so a width of 0 gives that minimum.
        col.Width = Math.Max(piWidth, col.MinimumWidth)
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        col.SortMode = pSortMode
        col.DefaultCellStyle.Alignment = pAlignment
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Font = New Font(pGrid.Font.FontFamily, psngFontSize, pFontStyle)

        pGrid.Columns.Add(col)
    End Sub
End Class
